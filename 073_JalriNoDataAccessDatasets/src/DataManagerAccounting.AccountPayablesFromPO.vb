Imports GalviNor.Core.Services
Imports GalviNor.Core
Imports JalriNo.DataAccess
Imports JalriNo.Common
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Web
Imports JalriNo
Imports GalviNor.Azure.EventGridV4
Imports System.Data.SqlTypes

Partial Public Class DataManagerAccounting
    Inherits DataManagerCommon

#Region "Insert, Update, Delete"

#Region "Account Payables"

    ''' <summary>
    ''' Builds accounts-payable records from purchase orders of three kinds (flowers, products and
    ''' hardgoods). Header fields are copied from the order table with an INSERT…SELECT, and box and
    ''' amount totals are computed from the order's lines table. The lines then go through
    ''' SaveAccountPayableLinesFromPO, which updates or inserts each one. Private overloads open
    ''' their own connection; the public overloads run on a command the caller supplies and dispose
    ''' it when they finish. A per-field change log and queries for payables and payments complete
    ''' the set. This overload reads the order lines first, then inserts the header and lines in one
    ''' transaction, allowing only one payable per order and type.
    ''' </summary>
    Private Function InsertAccountPayableFromPO(ByRef AccountPayableId As Integer, _
                                                ByVal PurchaseOrderId As Integer, _
                                                ByVal POType As Enums.POTypes, _
                                                ByVal CreatedBy As String) As Boolean

        ' Used only to read the order lines, before the connection below is opened, so those reads
        ' run outside this method's transaction.
        Dim DMProcurement As New DataManagerProcurement(ConnectionString)
        Dim SQLConn As New SqlClient.SqlConnection(ConnectionString)
        Dim SQLTran As SqlClient.SqlTransaction
        Dim SQLComm As New SqlClient.SqlCommand
        Dim SQLStr As String = ""
        Dim blnRet As Boolean = False

        Dim dtLines As New DataTable
        ' The line source depends on the order type. For any other POType value, dtLines stays an
        ' empty table and no lines are saved.
        Select Case POType
            Case Enums.POTypes.Flowers
                dtLines = DMProcurement.GetFlowerOrderLines(PurchaseOrderId)
            Case Enums.POTypes.Products
                dtLines = DMProcurement.GetProductOrderLines(PurchaseOrderId)
            Case Enums.POTypes.Hardgoods
                dtLines = DMProcurement.GetHardgoodOrderLines(PurchaseOrderId)
        End Select

        SQLConn.Open()

        SQLComm.Connection = SQLConn
        ' The command is bound to the transaction because SqlClient rejects a command on a
        ' connection with a pending local transaction unless its Transaction is set.
        SQLTran = SQLConn.BeginTransaction()
        SQLComm.CommandType = CommandType.Text
        SQLComm.Transaction = SQLTran

        Try
            'Insert AccountPayable Header
            SQLStr = "SELECT COUNT(*) from tblAccountsPayables WHERE POId = " & FormatSQLString(PurchaseOrderId) & " AND POType = " & (CType(POType, Integer)).ToString
            SQLComm.CommandText = SQLStr

            ' ExecuteScalar returns an Object. The comparison with 0 depends on late-bound
            ' conversion of the COUNT result.
            If SQLComm.ExecuteScalar = 0 Then
                AccountPayableId = GetNextID("tblAccountsPayables", "AccountPayableId")

                ' There is no column list, so the SELECT order must match the column order of
                ' tblAccountsPayables. AmountToPay is ROUND(SUM(BoxesReceived*Pack*Cost),2): lines
                ' of 3×10×0.25 and 2×25×0.10 give 7.50+5.00 = 12.50. TotalPaid and Status start at
                ' 0, BusinessType is 'Vendor', and InvoiceDate copies DueDate.
                SQLStr = "INSERT INTO tblAccountsPayables "
                SQLStr &= "SELECT " & AccountPayableId.ToString & " AS AccountPayableId, "
                SQLStr &= FormatSQLString(PurchaseOrderId) & " AS POId, "
                SQLStr &= (CType(POType, Integer)).ToString & " AS POType, "
                SQLStr &= " VendorId, "
                SQLStr &= " Reference, "
                SQLStr &= " DueDate, "
                SQLStr &= " DateReceived, "
                SQLStr &= " DateClosed, "
                SQLStr &= " (SELECT SUM(BoxesReceived) FROM <LinesTable> WHERE <Id> = <MainTable>.<Id>) AS BoxesReceived, "
                SQLStr &= " (SELECT ROUND(SUM(BoxesReceived * Pack * Cost),2) FROM <LinesTable> WHERE <Id> = <MainTable>.<Id>) AS AmountToPay, "
                SQLStr &= " 0 AS TotalPaid, "
                SQLStr &= " Comments, "
                SQLStr &= FormatSQLString(CreatedBy) & " AS CreatedBy, "
                SQLStr &= " GETDATE() AS DateCreated, "
                SQLStr &= " NULL AS ModifiedBy, "
                SQLStr &= " NULL AS DateModified, "
                SQLStr &= " InvoiceNumber AS Invoice, "
                SQLStr &= " 'Vendor' AS BusinessType, "
                SQLStr &= " DueDate AS InvoiceDate, "
                SQLStr &= " NULL AS AuditDateClosed, "
                SQLStr &= " NULL AS AuditClosedBy, "
                SQLStr &= " 0 AS Status"
                SQLStr &= " FROM <MainTable> "
                SQLStr &= "WHERE <Id> = " & PurchaseOrderId.ToString

                ' Fills the placeholders for the order type. Products read their header from
                ' tblFlowerOrders keyed by FlowerOrderId, with lines from tblProductOrderLines.
                ' For any other type the placeholders stay in the SQL, execution fails, and the
                ' Catch rolls back.
                Select Case POType
                    Case Enums.POTypes.Flowers : SQLStr = SQLStr.Replace("<MainTable>", "tblFlowerOrders") : SQLStr = SQLStr.Replace("<LinesTable>", "tblFlowerOrderLines") : SQLStr = SQLStr.Replace("<Id>", "FlowerOrderId")
                    Case Enums.POTypes.Products : SQLStr = SQLStr.Replace("<MainTable>", "tblFlowerOrders") : SQLStr = SQLStr.Replace("<LinesTable>", "tblProductOrderLines") : SQLStr = SQLStr.Replace("<Id>", "FlowerOrderId")
                    Case Enums.POTypes.Hardgoods : SQLStr = SQLStr.Replace("<MainTable>", "tblHardgoodOrders") : SQLStr = SQLStr.Replace("<LinesTable>", "tblHardgoodOrderLines") : SQLStr = SQLStr.Replace("<Id>", "HardgoodOrderId")
                End Select
                SQLComm.CommandText = SQLStr
                SQLComm.ExecuteNonQuery()

                '--add lines
                SaveAccountPayableLinesFromPO(AccountPayableId, dtLines, SQLComm)

                ' The commit comes only after the header and all lines. The line methods discard
                ' their own SQL errors, so a failed line does not stop this commit.
                SQLTran.Commit()
                blnRet = True
            Else
                ' Thrown inside the Try, so the Catch below sets the id to -1, rolls back, and
                ' rethrows this message to the caller.
                Throw New Exception("Error: There is a Account Payable related to this PO." & PurchaseOrderId.ToString)
            End If

        Catch ex As Exception
            ' On any failure the caller's ByRef variable receives -1.
            AccountPayableId = -1
            SQLTran.Rollback()
            ' Every failure is rethrown, so the method either returns True or raises an exception.
            Throw ex
        Finally
            ' Runs after both commit and rollback, closing and disposing the connection this
            ' method opened.
            SQLConn.Close()
            SQLComm.Dispose()
            SQLConn.Dispose()
        End Try

        Return blnRet

    End Function

    ''' <summary>
    ''' For each order-line row, asks GetAccountPayableLineId whether a payable line exists for its
    ''' POLineId and POTypeId. Nothing or -1 leads to an insert; any other value leads to an update.
    ''' An empty table does nothing. All calls share one command, and each callee overwrites its
    ''' CommandText.
    ''' </summary>
    Public Sub SaveAccountPayableLinesFromPO(ByVal AccountPayableId As Integer, ByVal dtLines As DataTable, ByRef Command As SqlCommand)

        Dim intAccountPayableLineId As Integer?
        For Each drLine As DataRow In dtLines.Rows
            ' Only the found/not-found outcome is used. The update locates its row again by
            ' AccountPayableId, POLineId and POType.
            intAccountPayableLineId = GetAccountPayableLineId(drLine("POLineId"), drLine("POTypeId"), Command)
            If intAccountPayableLineId IsNot Nothing Then
                If intAccountPayableLineId <> -1 Then
                    UpdateAccountPayableLinesFromPO(AccountPayableId, drLine, Command)
                Else
                    InsertAccountPayableLinesFromPO(AccountPayableId, drLine, Command)
                End If
            Else
                InsertAccountPayableLinesFromPO(AccountPayableId, drLine, Command)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Writes one tblAccountPayableLines row from an order line: exchange rate 1, currency from the
    ''' accounting settings, and units and cost chosen by order type. Rows with BoxesReceived of
    ''' zero or less write nothing, but the settings read and GetNextID still run for them.
    ''' </summary>
    Public Sub InsertAccountPayableLinesFromPO(ByVal AccountPayableId As Integer, ByVal drLine As DataRow, ByRef Command As SqlCommand)

        Dim dt As DataTable = GetAccountPayableLinesDataTable()
        Dim dr As DataRow

        Dim SQLStr As String = ""

        Dim dblExchangeRate As Decimal = 1
        Dim dblUnits As Decimal
        Dim intReturnedUnits As Decimal = 0
        Dim intReturnedBoxes As Integer = 0
        Dim strCurrencyCode As String
        Dim dblReferenceCost As Decimal
        Dim strCode As String
        Dim strName As String
        Dim strUnitOfMeasureCode As String
        Dim intAccountingAccountTypeId As Integer
        Dim intCostUnit As Integer
        Dim dblCost As Decimal

        Dim dmSettings As New DBManagerSettings(ConnectionString)
        ' The currency code is read from the accounting settings on every line.
        ' GetAccountingSettings is called with Nothing and indexed by column name.
        strCurrencyCode = dmSettings.GetAccountingSettings(Nothing)("CurrencyCode")

        ' Passes the shared command so the id lookup uses the caller's command rather than a new
        ' connection.
        Dim intAccountPayablesLineId As Integer = GetNextID("tblAccountPayableLines", "AccountPayableLineId", Command)
        Dim intPOTypeId As Integer = CInt(drLine("POTypeId"))

        ' Account type is 1 for flowers and products and 2 for hardgoods. Code is "-" except for
        ' products, which use their Code column. Hardgoods take cost from Cost; the others take it
        ' from CostPerUnit. An unknown type leaves Code as Nothing and cost as 0.
        Select Case intPOTypeId
            Case Enums.POTypes.Flowers
                intAccountingAccountTypeId = 1
                strCode = "-"
                dblCost = CDec(drLine("CostPerUnit"))
            Case Enums.POTypes.Products
                intAccountingAccountTypeId = 1
                strCode = drLine("Code").ToString
                dblCost = CDec(drLine("CostPerUnit"))
            Case Enums.POTypes.Hardgoods
                ' Only hardgoods set a unit code here. Flowers get theirs below, and products
                ' never set one, so Nothing reaches FormatSQLString for them.
                strUnitOfMeasureCode = "CA"
                intAccountingAccountTypeId = 2
                strCode = "-"
                dblCost = CDec(drLine("Cost"))
        End Select

        ' CInt throws on a DBNull BoxesReceived, so this column must hold a number.
        If CInt(drLine("BoxesReceived")) > 0 Then
            '--Get UOM for Flowers and Products
            If intPOTypeId = Enums.POTypes.Flowers Then

                ' With CostUnit 0, units are boxes × pack and the code is "BU"; otherwise units
                ' are boxes × pack × stems and the code is "SM". For example, 4 boxes, pack 10 and
                ' stems 25 give 40 or 1000 units.
                intCostUnit = CInt(drLine("CostUnit"))
                If intCostUnit = 0 Then
                    dblUnits = CDec(drLine("BoxesReceived")) * CDec(drLine("Pack"))
                    strUnitOfMeasureCode = "BU"
                Else
                    dblUnits = CDec(drLine("BoxesReceived")) * CDec(drLine("Pack")) * CDec(drLine("Stems"))
                    strUnitOfMeasureCode = "SM"
                End If

            Else
                ' Products and hardgoods always count units as boxes × pack.
                dblUnits = CDec(drLine("BoxesReceived")) * CDec(drLine("Pack"))
            End If

            ' The column list and the value list must stay in the same order. ReturnedUnits
            ' receives intReturnedBoxes, which stays 0. ReferenceCost is never assigned, so it
            ' goes in as 0. Each value is rendered as SQL text by FormatSQLString.
            Command.CommandText = " INSERT INTO tblAccountPayableLines ( " & _
                          " AccountPayableLineId, " & _
                          " AccountPayableId, " & _
                          " POLineId, " & _
                          " POType, " & _
                          " ExchangeRate, " & _
                          " ReferenceCost, " & _
                          " ReturnedUnits, " & _
                          " CurrencyCode, " & _
                          " Boxes, " & _
                          " Code, " & _
                          " Name, " & _
                          " UnitOfMeasureCode, " & _
                          " Units, " & _
                          " UnitCost, " & _
                          " AccountingAccountTypeId " & _
                          " ) VALUES ( " & _
                           FormatSQLString(intAccountPayablesLineId) & "," & _
                           FormatSQLString(AccountPayableId) & "," & _
                           FormatSQLString(drLine("POLineId")) & "," & _
                           FormatSQLString(drLine("POTypeId")) & "," & _
                           FormatSQLString(dblExchangeRate) & "," & _
                           FormatSQLString(dblReferenceCost) & "," & _
                           FormatSQLString(intReturnedBoxes) & "," & _
                           FormatSQLString(strCurrencyCode) & "," & _
                           FormatSQLString(drLine("BoxesReceived")) & "," & _
                           FormatSQLString(strCode) & "," & _
                           FormatSQLString(drLine("Name")) & "," & _
                           FormatSQLString(strUnitOfMeasureCode) & "," & _
                           FormatSQLString(dblUnits) & "," & _
                           FormatSQLString(dblCost) & "," & _
                           FormatSQLString(intAccountingAccountTypeId) & " ) "
            ' Any error from this insert is caught and discarded, so the loop in
            ' SaveAccountPayableLinesFromPO carries on with the next row.
            Try
                Command.ExecuteNonQuery()
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Recomputes Boxes, Units and UnitCost with the same formulas as the insert. Code, Name, unit
    ''' code and currency stay untouched. There is no BoxesReceived &gt; 0 test here, so a line
    ''' dropping to 0 boxes gets Units 0 instead of being skipped.
    ''' </summary>
    Public Sub UpdateAccountPayableLinesFromPO(ByVal AccountPayableId As Integer,
                                               ByVal drLine As DataRow,
                                               ByRef Command As SqlCommand)

        Dim dt As DataTable = GetAccountPayableLinesDataTable()
        Dim dr As DataRow

        Dim SQLStr As String = ""

        Dim dblUnits As Decimal
        Dim intCostUnit As Integer
        Dim dblCost As Decimal

        Select Case CInt(drLine("POTypeId"))
            Case Enums.POTypes.Flowers
                intCostUnit = CInt(drLine("CostUnit"))
                If intCostUnit = 0 Then
                    dblUnits = CDec(drLine("BoxesReceived")) * CDec(drLine("Pack"))
                Else
                    dblUnits = CDec(drLine("BoxesReceived")) * CDec(drLine("Pack")) * CDec(drLine("Stems"))
                End If
                dblCost = CDec(drLine("CostPerUnit"))
            Case Enums.POTypes.Products
                dblUnits = CDec(drLine("BoxesReceived")) * CDec(drLine("Pack"))
                dblCost = CDec(drLine("CostPerUnit"))
            Case Enums.POTypes.Hardgoods
                dblUnits = CDec(drLine("BoxesReceived")) * CDec(drLine("Pack"))
                dblCost = CDec(drLine("Cost"))
        End Select

        ' The row is matched by AccountPayableId, POLineId and POType; AccountPayableId appears
        ' twice in the condition with the same value. The id values are concatenated as text from
        ' the row.
        SQLStr = " UPDATE tblAccountPayableLines SET "
        SQLStr &= "  Boxes = " & FormatSQLString(drLine("BoxesReceived")) & ","
        SQLStr &= "  Units = " & FormatSQLString(dblUnits) & ","
        SQLStr &= "  UnitCost = " & FormatSQLString(dblCost)
        SQLStr &= "  WHERE AccountPayableId = " & AccountPayableId.ToString
        SQLStr &= "  AND POLineiD = " & drLine("POLineId").ToString & " AND POType = " & drLine("POTypeId").ToString & " AND AccountPayableId = " & AccountPayableId.ToString

        ' As in the insert, a failing update is discarded and the caller sees no error.
        Try
            Command.CommandText = SQLStr
            Command.ExecuteNonQuery()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns an empty table whose columns follow the line fields used in the insert, plus Cost.
    ''' ExchangeRate, ReferenceCost and Cost are typed Double, while Units and UnitCost are Decimal.
    ''' </summary>
    Protected Function GetAccountPayableLinesDataTable() As DataTable

        Dim dt As New DataTable

        dt.Columns.Add("AccountPayableId", Type.GetType("System.Int32"))
        dt.Columns.Add("AccountPayableLineId", Type.GetType("System.Int32"))
        dt.Columns.Add("POLineId", Type.GetType("System.Int32"))
        dt.Columns.Add("POType", Type.GetType("System.Int32"))
        dt.Columns.Add("ExchangeRate", Type.GetType("System.Double"))
        dt.Columns.Add("ReturnedUnits", Type.GetType("System.Int32"))
        dt.Columns.Add("CurrencyCode", Type.GetType("System.String"))
        dt.Columns.Add("ReferenceCost", Type.GetType("System.Double"))
        dt.Columns.Add("Cost", Type.GetType("System.Double"))
        dt.Columns.Add("Boxes", Type.GetType("System.Int32"))
        dt.Columns.Add("Code", Type.GetType("System.String"))
        dt.Columns.Add("Name", Type.GetType("System.String"))
        dt.Columns.Add("UnitOfMeasureCode", Type.GetType("System.String"))
        dt.Columns.Add("AccountingAccountTypeId", Type.GetType("System.Int32"))
        dt.Columns.Add("Units", Type.GetType("System.Decimal"))
        dt.Columns.Add("UnitCost", Type.GetType("System.Decimal"))

        Return dt

    End Function

    ''' <summary>
    ''' Refreshes only the header from the current order on a connection of its own, with no
    ''' transaction and no change to lines. It returns False on any error instead of throwing.
    ''' </summary>
    Private Function UpdateAccountPayableFromPO(ByVal AccountPayableId As Integer,
                                               ByVal PurchaseOrderId As Integer,
                                               ByVal POType As Enums.POTypes,
                                               ByVal CreatedBy As String) As Boolean

        Dim SQLConn As New SqlClient.SqlConnection(ConnectionString)
        Dim DMProcurement As New DataManagerProcurement(ConnectionString)
        Dim SQLComm As New SqlClient.SqlCommand
        Dim SQLStr As String = ""
        Dim blnRet As Boolean = False

        'Update AccountPayable Header
        SQLStr = " UPDATE tblAccountsPayables SET "
        ' UPDATE…FROM joins the order table to the payable. BoxesReceived and AmountToPay are
        ' recomputed from the lines table with the same SUM and ROUND as the insert, and
        ' ModifiedBy receives the CreatedBy argument.
        SQLStr &= "  tblAccountsPayables.VendorId = <MainTable>.VendorId, "
        SQLStr &= "  tblAccountsPayables.Reference = <MainTable>.Reference, "
        SQLStr &= "  tblAccountsPayables.DueDate = <MainTable>.DueDate, "
        SQLStr &= "  tblAccountsPayables.DateReceived = <MainTable>.DateReceived, "
        SQLStr &= "  tblAccountsPayables.DateClosed = <MainTable>.DateClosed, "
        SQLStr &= "  tblAccountsPayables.BoxesReceived = (SELECT SUM(BoxesReceived) FROM <LinesTable> WHERE <Id> = <MainTable>.<Id>), "
        SQLStr &= "  tblAccountsPayables.AmountToPay = (SELECT ROUND(SUM(BoxesReceived * Pack * Cost),2) FROM <LinesTable> WHERE <Id> = <MainTable>.<Id>), "
        SQLStr &= "  tblAccountsPayables.Comments = <MainTable>.Comments, "
        SQLStr &= "  tblAccountsPayables.ModifiedBy = " & FormatSQLString(CreatedBy) & ", "
        SQLStr &= "  tblAccountsPayables.DateModified = GETDATE(), "
        SQLStr &= "  tblAccountsPayables.Invoice = <MainTable>.InvoiceNumber "
        SQLStr &= " FROM <MainTable> INNER JOIN tblAccountsPayables AS ap "
        SQLStr &= " ON <MainTable>.<Id> = ap.POId "
        ' When the order id and payable id match no row, nothing changes and the method still
        ' returns True.
        SQLStr &= " WHERE <Id> = " & PurchaseOrderId.ToString
        SQLStr &= " AND AccountPayableId = " & AccountPayableId.ToString

        ' Uses the same placeholder substitution as the insert, including tblFlowerOrders for
        ' product orders.
        Select Case POType
            Case Enums.POTypes.Flowers : SQLStr = SQLStr.Replace("<MainTable>", "tblFlowerOrders") : SQLStr = SQLStr.Replace("<LinesTable>", "tblFlowerOrderLines") : SQLStr = SQLStr.Replace("<Id>", "FlowerOrderId")
            Case Enums.POTypes.Products : SQLStr = SQLStr.Replace("<MainTable>", "tblFlowerOrders") : SQLStr = SQLStr.Replace("<LinesTable>", "tblProductOrderLines") : SQLStr = SQLStr.Replace("<Id>", "FlowerOrderId")
            Case Enums.POTypes.Hardgoods : SQLStr = SQLStr.Replace("<MainTable>", "tblHardgoodOrders") : SQLStr = SQLStr.Replace("<LinesTable>", "tblHardgoodOrderLines") : SQLStr = SQLStr.Replace("<Id>", "HardgoodOrderId")
        End Select

        SQLConn.Open()

        SQLComm.Connection = SQLConn
        SQLComm.CommandText = SQLStr

        Try
            ' Success here only means the statement ran. The number of affected rows is not
            ' checked.
            SQLComm.ExecuteNonQuery()
            blnRet = True
        Catch ex As Exception
            blnRet = False
        Finally
            SQLConn.Close()
            SQLComm.Dispose()
            SQLConn.Dispose()
        End Try

        Return blnRet

    End Function

    ''' <summary>
    ''' Runs on a command the caller has already bound to an open connection, and to any transaction
    ''' the caller began. Unlike the private overload, it does not check for an existing payable and
    ''' does no commit or rollback; the caller owns those steps. The given dtLines is used as is
    ''' rather than read from the order.
    ''' </summary>
    Public Function InsertAccountPayableFromPO(ByRef AccountPayableId As Integer,
                                               ByVal PurchaseOrderId As Integer,
                                               ByVal POType As Enums.POTypes,
                                               ByVal CreatedBy As String,
                                               ByVal dtLines As DataTable,
                                               ByVal Command As SqlCommand) As Boolean
        Dim SQLStr As String = ""
        Dim blnRet As Boolean = False
        Dim dmProcurement As New DataManagerProcurement(ConnectionString)

        ' The new id is written to the caller's variable before the insert. It is not reset to -1
        ' on failure, so after an exception it still holds this id.
        AccountPayableId = GetNextID("tblAccountsPayables", "AccountPayableId", Command)

        ' Builds the same header INSERT…SELECT as the private overload, and the column order must
        ' match tblAccountsPayables in the same way.
        SQLStr = "INSERT INTO tblAccountsPayables "
        SQLStr &= "SELECT " & AccountPayableId.ToString & " AS AccountPayableId, "
        SQLStr &= FormatSQLString(PurchaseOrderId) & " AS POId, "
        SQLStr &= (CType(POType, Integer)).ToString & " AS POType, "
        SQLStr &= " VendorId, "
        SQLStr &= " Reference, "
        SQLStr &= " DueDate, "
        SQLStr &= " DateReceived, "
        SQLStr &= " DateClosed, "
        SQLStr &= " (SELECT SUM(BoxesReceived) FROM <LinesTable> WHERE <Id> = <MainTable>.<Id>) AS BoxesReceived, "
        SQLStr &= " (SELECT ROUND(SUM(BoxesReceived * Pack * Cost),2) FROM <LinesTable> WHERE <Id> = <MainTable>.<Id>) AS AmountToPay, "
        SQLStr &= " 0 AS TotalPaid, "
        SQLStr &= " Comments, "
        SQLStr &= FormatSQLString(CreatedBy) & " AS CreatedBy, "
        SQLStr &= " GETDATE() AS DateCreated, "
        SQLStr &= " NULL AS ModifiedBy, "
        SQLStr &= " NULL AS DateModified, "
        SQLStr &= " InvoiceNumber AS Invoice, "
        SQLStr &= " 'Vendor' AS BusinessType, "
        SQLStr &= " DueDate AS InvoiceDate, "
        SQLStr &= " NULL AS AuditDateClosed, "
        SQLStr &= " NULL AS AuditClosedBy, "
        SQLStr &= " 0 AS Status"
        SQLStr &= " FROM <MainTable> "
        SQLStr &= "WHERE <Id> = " & PurchaseOrderId.ToString

        Select Case POType
            Case Enums.POTypes.Flowers : SQLStr = SQLStr.Replace("<MainTable>", "tblFlowerOrders") : SQLStr = SQLStr.Replace("<LinesTable>", "tblFlowerOrderLines") : SQLStr = SQLStr.Replace("<Id>", "FlowerOrderId")
            Case Enums.POTypes.Products : SQLStr = SQLStr.Replace("<MainTable>", "tblFlowerOrders") : SQLStr = SQLStr.Replace("<LinesTable>", "tblProductOrderLines") : SQLStr = SQLStr.Replace("<Id>", "FlowerOrderId")
            Case Enums.POTypes.Hardgoods : SQLStr = SQLStr.Replace("<MainTable>", "tblHardgoodOrders") : SQLStr = SQLStr.Replace("<LinesTable>", "tblHardgoodOrderLines") : SQLStr = SQLStr.Replace("<Id>", "HardgoodOrderId")
        End Select

        ' Header and lines run on the one command, so they fall inside the caller's transaction,
        ' if it has one. Line errors are discarded inside the line methods.
        Try
            Command.CommandText = SQLStr
            Command.ExecuteNonQuery()

            '--add lines
            SaveAccountPayableLinesFromPO(AccountPayableId, dtLines, Command)

            blnRet = True
        Catch ex As System.Exception
            Throw ex
        Finally
            ' The caller's command is disposed on success and on failure, so the caller should not
            ' use it afterwards.
            Command.Dispose()
        End Try

        Return blnRet

    End Function

    '--Update existing payable
    Public Function UpdateAccountPayableFromPO(ByVal AccountPayableId As Integer,
                                               ByVal PurchaseOrderId As Integer,
                                               ByVal POType As Enums.POTypes,
                                               ByVal CreatedBy As String,
                                               ByVal dtLines As DataTable,
                                               ByVal Command As SqlCommand) As Boolean


        ' Refreshes the header from the order, then passes dtLines to
        ' SaveAccountPayableLinesFromPO, which updates matching lines and inserts new ones.
        ' Payable lines for order lines missing from dtLines are left in place. Errors are
        ' rethrown and the caller's command is disposed, as in the public insert.
        Dim SQLStr As String = ""
        Dim blnRet As Boolean = False

        'Update AccountPayable Header
        SQLStr = " UPDATE tblAccountsPayables SET "
        SQLStr &= "  tblAccountsPayables.VendorId = <MainTable>.VendorId, "
        SQLStr &= "  tblAccountsPayables.Reference = <MainTable>.Reference, "
        SQLStr &= "  tblAccountsPayables.DueDate = <MainTable>.DueDate, "
        SQLStr &= "  tblAccountsPayables.DateReceived = <MainTable>.DateReceived, "
        SQLStr &= "  tblAccountsPayables.DateClosed = <MainTable>.DateClosed, "
        SQLStr &= "  tblAccountsPayables.BoxesReceived = (SELECT SUM(BoxesReceived) FROM <LinesTable> WHERE <Id> = <MainTable>.<Id>), "
        SQLStr &= "  tblAccountsPayables.AmountToPay = (SELECT ROUND(SUM(BoxesReceived * Pack * Cost),2) FROM <LinesTable> WHERE <Id> = <MainTable>.<Id>), "
        SQLStr &= "  tblAccountsPayables.Comments = <MainTable>.Comments, "
        SQLStr &= "  tblAccountsPayables.ModifiedBy = " & FormatSQLString(CreatedBy) & ", "
        SQLStr &= "  tblAccountsPayables.DateModified = GETDATE(), "
        SQLStr &= "  tblAccountsPayables.Invoice = <MainTable>.InvoiceNumber "
        SQLStr &= " FROM <MainTable> INNER JOIN tblAccountsPayables AS ap "
        SQLStr &= " ON <MainTable>.<Id> = ap.POId "
        SQLStr &= " WHERE <Id> = " & PurchaseOrderId.ToString
        SQLStr &= " AND AccountPayableId = " & AccountPayableId.ToString

        Select Case POType
            Case Enums.POTypes.Flowers : SQLStr = SQLStr.Replace("<MainTable>", "tblFlowerOrders") : SQLStr = SQLStr.Replace("<LinesTable>", "tblFlowerOrderLines") : SQLStr = SQLStr.Replace("<Id>", "FlowerOrderId")
            Case Enums.POTypes.Products : SQLStr = SQLStr.Replace("<MainTable>", "tblFlowerOrders") : SQLStr = SQLStr.Replace("<LinesTable>", "tblProductOrderLines") : SQLStr = SQLStr.Replace("<Id>", "FlowerOrderId")
            Case Enums.POTypes.Hardgoods : SQLStr = SQLStr.Replace("<MainTable>", "tblHardgoodOrders") : SQLStr = SQLStr.Replace("<LinesTable>", "tblHardgoodOrderLines") : SQLStr = SQLStr.Replace("<Id>", "HardgoodOrderId")
        End Select

        ' A header update that matches no row still goes on to save the lines, and the method
        ' returns True.
        Try
            Command.CommandText = SQLStr
            Command.ExecuteNonQuery()

            '--add lines
            SaveAccountPayableLinesFromPO(AccountPayableId, dtLines, Command)

            blnRet = True
        Catch ex As System.Exception
            Throw ex
        Finally
            Command.Dispose()
        End Try

        Return blnRet

    End Function

    ''' <summary>
    ''' Writes one audit row per field whose value changed between the first rows of LastVersion and
    ''' NewVersion. LastVersion's columns drive the comparison, so NewVersion must have every one of
    ''' them, and both tables need at least one row. There is no transaction: a failure partway
    ''' through keeps the rows already written and returns False.
    ''' </summary>
    Public Function SaveAccountPayableChanges(ByVal LastVersion As DataTable, ByVal NewVersion As DataTable, ByVal ChangedBy As String) As Boolean

        Dim SQLConn As New SqlClient.SqlConnection(ConnectionString)
        Dim SQLComm As New SqlClient.SqlCommand
        Dim SQLStr As String = ""
        Dim drOld As DataRow
        Dim drNew As DataRow
        Dim dcColumn As DataColumn
        Dim intAccountPayableId As Integer
        Dim strFieldName As String
        Dim blnRet As Boolean = False

        drOld = LastVersion.Rows(0)
        drNew = NewVersion.Rows(0)
        ' Read before the Try, so a missing row or a non-numeric id throws to the caller instead
        ' of returning False.
        intAccountPayableId = drNew("AccountPayableId")

        SQLConn.Open()
        SQLComm.Connection = SQLConn

        Try
            For Each dcColumn In LastVersion.Columns
                ' Values are compared after FormatUITextString, so two values that format to the
                ' same text are not logged. Changing Reference from A1 to A2 logs one row with
                ' FieldName Reference, OldValue A1 and NewValue A2.
                If DataManagerGeneral.FormatUITextString(drOld(dcColumn.ColumnName)) <> DataManagerGeneral.FormatUITextString(drNew(dcColumn.ColumnName)) Then
                    strFieldName = dcColumn.ColumnName

                    SQLStr = " INSERT INTO tblAccountsPayablesAndChanges ( AccountPayableId, ChangedBy, LogDate, "
                    SQLStr &= " FieldName, OldValue, NewValue )"
                    SQLStr &= " VALUES ( "
                    SQLStr &= intAccountPayableId.ToString & ","
                    SQLStr &= DataManagerGeneral.FormatSQLString(ChangedBy) & ","
                    SQLStr &= "GETDATE(), "
                    SQLStr &= DataManagerGeneral.FormatSQLString(strFieldName) & ","
                    SQLStr &= "@OldValue,"
                    SQLStr &= "@NewValue ) "

                    SQLComm.CommandText = SQLStr
                    ' The same command is reused for each changed field, so the old parameters are
                    ' cleared before @OldValue and @NewValue are added again.
                    SQLComm.Parameters.Clear()
                    SQLComm.Parameters.AddWithValue("@OldValue", drOld(dcColumn.ColumnName).ToString)
                    SQLComm.Parameters.AddWithValue("@NewValue", drNew(dcColumn.ColumnName).ToString)
                    SQLComm.ExecuteNonQuery()

                End If
            Next
            blnRet = True

        Catch ex As Exception
            blnRet = False
        Finally
            SQLConn.Close()
            SQLComm.Dispose()
            SQLConn.Dispose()
        End Try

        Return blnRet

    End Function

#End Region

#End Region

#Region "Select"

    ''' <summary>
    ''' Returns every column of the payable, or an empty table when the id matches nothing.
    ''' </summary>
    Public Function GetAccountPayable(ByVal AccountPayableId As Integer) As DataTable

        Dim SQLStr = " SELECT * FROM tblAccountsPayables WHERE AccountPayableId = " & AccountPayableId.ToString

        Return GetDataTable(SQLStr)

    End Function

    Public Function GetAccountPayablePayment(ByVal PaymentId As Integer) As DataTable

        Dim SQLStr = " SELECT * FROM tblAccountsPayablesAndPayments WHERE PaymentId = " & PaymentId.ToString

        Return GetDataTable(SQLStr)

    End Function

    ''' <summary>
    ''' Lists payments between two date strings. " 00:00" and " 23:59" are appended to span whole
    ''' days, and single quotes in the inputs are doubled.
    ''' </summary>
    Public Function GetAccountPayablesPayments(ByVal DateFrom As String,
                                               ByVal DateTo As String,
                                               ByVal POType As Enums.POTypes,
                                               ByVal SortBy As String,
                                               ByVal SortMode As String) As DataTable

        Dim SQLStr As String = ""
        SQLStr = "SELECT * "
        SQLStr &= " FROM qryAccountsPayablesAndPayments "
        SQLStr &= " WHERE PaymentDate >= '" & Replace(DateFrom, "'", "''") & " 00:00' AND PaymentDate <= '" & Replace(DateTo, "'", "''") & " 23:59'"
        ' A POType of -1 turns off the type filter, so payments of all types are returned.
        If POType <> -1 Then
            SQLStr &= " AND POType = " & (CType(POType, Integer)).ToString
        End If
        ' SortBy and SortMode are appended exactly as given, so they must form a valid ORDER BY
        ' clause.
        SQLStr &= " ORDER BY " & SortBy & " " & SortMode

        Return GetDataTable(SQLStr)

    End Function

    ''' <summary>
    ''' Sums Amount over qryAccountsPayablesAndPayments, grouped by a caller-supplied column list
    ''' that goes into both SELECT and GROUP BY. Each filter takes "-1" to mean no filter, or a
    ''' comma-separated list placed inside IN. For example, Vendors "3,7" adds VendorId IN (3,7).
    ''' </summary>
    Public Function GetAccountPayablesPayments(ByVal Columns As String,
                                               ByVal Vendors As String,
                                               ByVal PaymentMethods As String,
                                               ByVal PaymentTypes As String,
                                               ByVal PaymentDateFrom As String,
                                               ByVal PaymentDateTo As String,
                                               ByVal SortBy As String,
                                               ByVal SortMode As String) As DataTable

        Dim SQLStr As String = ""
        Dim dtResults As DataTable

        SQLStr = "SELECT " & Columns
        SQLStr &= ", SUM(Amount) AS Amount"
        SQLStr &= " FROM qryAccountsPayablesAndPayments "
        SQLStr &= " WHERE PaymentDate >= '" & Replace(PaymentDateFrom, "'", "''") & " 00:00'"
        SQLStr &= " AND PaymentDate <= '" & Replace(PaymentDateTo, "'", "''") & " 23:59'"

        If Vendors <> "-1" Then
            SQLStr &= " AND VendorId IN (" & Vendors & ")"
        End If
        If PaymentMethods <> "-1" Then
            SQLStr &= " AND PaymentMethod IN (" & PaymentMethods & ")"
        End If
        If PaymentTypes <> "-1" Then
            SQLStr &= " AND PaymentType IN (" & PaymentTypes & ")"
        End If

        SQLStr &= " GROUP BY " & Columns

        SQLStr &= " ORDER BY " & SortBy & " " & SortMode

        ' The payment-date range is applied as in the other overload; rows are grouped by Columns
        ' and ordered by SortBy and SortMode as given.
        dtResults = GetDataTable(SQLStr)

        Return dtResults

    End Function

#End Region

End Class

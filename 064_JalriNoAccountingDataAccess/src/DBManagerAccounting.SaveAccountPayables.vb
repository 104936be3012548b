Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Accounting.BusinessEntities
Imports System.Data

Partial Public Class DBManagerAccounting
    Inherits DBManagerCommon
#Region "Internal Methods"
    ''' <summary>
    ''' Adds nine nullable columns (BoxId, Boxes, POLineId, InventoryItemId, CompanyId, Pack,
    ''' ZoneId, StatusId, ApprovedBy) to the table passed in and returns that same instance, so the
    ''' caller's table is changed in place. Every column is Int32 except InventoryItemId and
    ''' ApprovedBy, which hold strings. Calling it twice on one table fails on the second call,
    ''' because a DataTable rejects a column name it already has.
    ''' </summary>
    Protected Function GetDataTableStructure(ByVal dtFlowersInventory As DataTable) As DataTable

        Dim dcBoxId As DataColumn, dcBoxes As DataColumn, dcPOLineId As DataColumn, dcInventoryItemId As DataColumn, dcCompanyId As DataColumn, dcPack As DataColumn
        Dim dcZoneId As DataColumn, dcStatusId As DataColumn, dcApprovedBy As DataColumn


        dcBoxId = New DataColumn()
        dcBoxId.ColumnName = "BoxId"
        dcBoxId.DataType = System.Type.GetType("System.Int32")
        dcBoxId.AllowDBNull = True
        dcBoxId.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dcBoxId)

        dcBoxes = New DataColumn()
        dcBoxes.ColumnName = "Boxes"
        dcBoxes.DataType = System.Type.GetType("System.Int32")
        dcBoxes.AllowDBNull = True
        dcBoxes.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dcBoxes)

        dcPOLineId = New DataColumn()
        dcPOLineId.ColumnName = "POLineId"
        dcPOLineId.DataType = System.Type.GetType("System.Int32")
        dcPOLineId.AllowDBNull = True
        dcPOLineId.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dcPOLineId)

        dcInventoryItemId = New DataColumn()
        dcInventoryItemId.ColumnName = "InventoryItemId"
        dcInventoryItemId.DataType = System.Type.GetType("System.String")
        dcInventoryItemId.AllowDBNull = True
        dcInventoryItemId.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dcInventoryItemId)


        dcCompanyId = New DataColumn()
        dcCompanyId.ColumnName = "CompanyId"
        dcCompanyId.DataType = System.Type.GetType("System.Int32")
        dcCompanyId.AllowDBNull = True
        dcCompanyId.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dcCompanyId)


        dcPack = New DataColumn()
        dcPack.ColumnName = "Pack"
        dcPack.DataType = System.Type.GetType("System.Int32")
        dcPack.AllowDBNull = True
        dcPack.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dcPack)

        dcZoneId = New DataColumn()
        dcZoneId.ColumnName = "ZoneId"
        dcZoneId.DataType = System.Type.GetType("System.Int32")
        dcZoneId.AllowDBNull = True
        dcZoneId.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dcZoneId)


        dcStatusId = New DataColumn()
        dcStatusId.ColumnName = "StatusId"
        dcStatusId.DataType = System.Type.GetType("System.Int32")
        dcStatusId.AllowDBNull = True
        dcStatusId.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dcStatusId)

        dcApprovedBy = New DataColumn()
        dcApprovedBy.ColumnName = "ApprovedBy"
        dcApprovedBy.DataType = System.Type.GetType("System.String")
        dcApprovedBy.AllowDBNull = True
        dcApprovedBy.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dcApprovedBy)

        Return dtFlowersInventory
    End Function

#End Region

#Region "Save Account Payables"

    ''' <summary>
    ''' Saves a batch of payables in one transaction: an Id of -1 means insert (header plus its
    ''' lines), any other Id means update the header only. With a ContextCommand, the caller's
    ''' command, connection and transaction are reused, and the caller owns commit, rollback and
    ''' disposal. Without one, the method opens its own connection and transaction, so one failing
    ''' payable rolls back the whole batch.
    ''' </summary>
    Public Sub SaveAccountPayable(ByVal AccountPayables As List(Of AccountPayable), Optional ByVal ContextCommand As SqlCommand = Nothing)
        Dim Command As SqlCommand
        Dim Connection As SqlConnection
        Dim Transaction As SqlTransaction
        ' Collects the payables that get a new Id in this call, so the catch block can put them
        ' back to -1 if anything fails.
        Dim NewAccountPayables As New List(Of AccountPayable)

        ' Transaction and Connection are assigned only in the Else branch; every later use of them
        ' is guarded by the same ContextCommand Is Nothing test.
        If Not ContextCommand Is Nothing Then
            Command = ContextCommand
        Else
            Connection = New SqlConnection(ConnString)
            Command = New SqlCommand
            Connection.Open()
            Transaction = Connection.BeginTransaction
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction
        End If

        Try
            For Each oAccountPayable As AccountPayable In AccountPayables

                If oAccountPayable.Id = -1 Then
                    ' The new Id is taken from the payables table through the shared command,
                    ' before the duplicate check, so even a rejected payable is listed in
                    ' NewAccountPayables and gets reset.
                    oAccountPayable.Id = GetNextID("tblAccountsPayables", "AccountPayableId", Command)
                    NewAccountPayables.Add(oAccountPayable)

                    ' Allows at most one payable per PO: a row with the same POId and POType
                    ' already in the table stops the insert.
                    Command.CommandText = " SELECT COUNT(*) from tblAccountsPayables WHERE POId = " + FormatSQLString(oAccountPayable.POId) + " AND POType = " + FormatSQLString(oAccountPayable.POType)
                    ' A count of 0 means the PO has no payable yet, so the insert goes ahead; any
                    ' other count goes to the Else branch below.
                    If Command.ExecuteScalar = 0 Then
                        ' InvoiceDate and DateCreated are both set by the server clock with
                        ' GETDATE(); the object's InvoiceDate is not used on insert, though the
                        ' update path below does write it.
                        Command.CommandText = _
                       " INSERT INTO tblAccountsPayables ( " + _
                       " AccountPayableId, " + _
                       " POType, " + _
                       " POId, " + _
                       " VendorId, " + _
                       " Reference, " + _
                       " DueDate, " + _
                       " InvoiceDate, " + _
                       " DateReceived, " + _
                       " DateClosed, " + _
                       " BoxesReceived, " + _
                       " AmountToPay, " + _
                       " Comments, " + _
                       " CreatedBy, " + _
                       " DateCreated, " + _
                       " Invoice, " + _
                       " BusinessType " + _
                       ") VALUES ( " + _
                       FormatSQLString(oAccountPayable.Id) + "," + _
                       FormatSQLString(oAccountPayable.POType) + "," + _
                       FormatSQLString(oAccountPayable.POId) + "," + _
                       FormatSQLString(oAccountPayable.VendorId) + "," + _
                       FormatSQLString(oAccountPayable.Reference) + "," + _
                       FormatSQLString(oAccountPayable.DueDate) + "," + _
                       " GETDATE()," + _
                       FormatSQLString(oAccountPayable.DateReceived) + "," + _
                       FormatSQLString(oAccountPayable.DateClosed) + "," + _
                       FormatSQLString(oAccountPayable.BoxesReceived) + "," + _
                       FormatSQLString(oAccountPayable.AmountToPay) + "," + _
                       FormatSQLString(oAccountPayable.Comments) + "," + _
                       FormatSQLString(oAccountPayable.CreatedBy) + "," + _
                       " GETDATE()," + _
                       FormatSQLString(oAccountPayable.Invoice) + "," + _
                       FormatSQLString(oAccountPayable.BusinessType) + " ) "

                        Command.ExecuteNonQuery()

                        ' Each line is stamped with the header's new Id before saving, so the line
                        ' rows point at this payable. Passing Command keeps the line inserts in
                        ' the same transaction as the header.
                        For Each oAccountPayableLine As AccountPayableLines In oAccountPayable.Lines
                            oAccountPayableLine.AccountPayableId = oAccountPayable.Id

                            ' SaveAccountPayableLines returns the same object it was given, so
                            ' this assignment only rebinds the loop variable; the Lines collection
                            ' itself is unchanged.
                            oAccountPayableLine = SaveAccountPayableLines(oAccountPayableLine, Command)
                        Next
                    Else
                        ' Raising here sends control to the catch block, which resets the Ids and,
                        ' with a self-owned transaction, rolls back every payable already written
                        ' in this batch.
                        Throw New Exception("Error: There is a Account Payable related to this PO." + FormatSQLString(oAccountPayable.POId))
                    End If

                Else
                    ' Updates only the header. POType, POId, DateClosed and CreatedBy keep their
                    ' stored values, and the payable's Lines are not saved on this path.
                    Command.CommandText = _
                        " UPDATE tblAccountsPayables SET  " + _
                        " VendorId = " + FormatSQLString(oAccountPayable.VendorId) + _
                        ", Reference = " + FormatSQLString(oAccountPayable.Reference) + _
                        ", DueDate = " + FormatSQLString(oAccountPayable.DueDate) + _
                        ", InvoiceDate = " + FormatSQLString(oAccountPayable.InvoiceDate) + _
                        ", DateReceived = " + FormatSQLString(oAccountPayable.DateReceived) + _
                        ", BoxesReceived = " + FormatSQLString(oAccountPayable.BoxesReceived) + _
                        ", AmountToPay = " + FormatSQLString(oAccountPayable.AmountToPay) + _
                        ", Comments = " + FormatSQLString(oAccountPayable.Comments) + _
                        ", ModifiedBy = " + FormatSQLString(oAccountPayable.ModifiedBy) + _
                        ", DateModified = GETDATE() " + _
                        ", Invoice = " + FormatSQLString(oAccountPayable.Invoice) + _
                        ", BusinessType = " + FormatSQLString(oAccountPayable.BusinessType) + _
                        " WHERE AccountPayableId = " + FormatSQLString(oAccountPayable.Id)

                    Command.ExecuteNonQuery()


                End If
            Next
            ' Commits only when the transaction was opened here; with a ContextCommand, committing
            ' is left to the caller.
            If ContextCommand Is Nothing Then
                Transaction.Commit()
            End If
        Catch ex As Exception
            ' Puts every payable that got an Id in this call, and each of its lines, back to -1,
            ' so the caller can submit the same objects again and they will be treated as new.
            ' Payables that were updates keep their Ids.
            For Each oNewAccountPayable As AccountPayable In NewAccountPayables
                oNewAccountPayable.Id = -1
                For Each oNewLine As AccountPayableLines In oNewAccountPayable.Lines
                    oNewLine.Id = -1
                Next
            Next
            If ContextCommand Is Nothing Then
                Transaction.Rollback()
            End If
            ' The exception is raised again after the cleanup, so the caller still sees the
            ' failure.
            Throw ex
        Finally
            ' The connection, transaction and command are closed and disposed only when they were
            ' created here; a shared ContextCommand is left open for its owner.
            If ContextCommand Is Nothing Then
                Connection.Close()
                Transaction.Dispose()
                Command.Dispose()
                Connection.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Inserts a line when its Id is -1 and updates it otherwise, using the caller's command and
    ''' transaction when one is given, or its own connection and transaction when not. It returns
    ''' the same line object, with the new Id set when an Id was generated.
    ''' </summary>
    Public Function SaveAccountPayableLines(ByVal AccountPayableLine As AccountPayableLines, Optional ByVal ContextCommand As SqlCommand = Nothing) As AccountPayableLines
        Dim Connection As SqlConnection, Command As SqlCommand, Transaction As SqlTransaction

        If Not ContextCommand Is Nothing Then
            Command = ContextCommand
        Else
            Connection = New SqlConnection(ConnString)
            Command = New SqlCommand
            Connection.Open()
            Transaction = Connection.BeginTransaction()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction
        End If

        Try


            If AccountPayableLine.Id = -1 Then
                ' The Id is generated before the Boxes test, so a line with zero or negative Boxes
                ' still ends up with a new Id even though no row is inserted for it.
                AccountPayableLine.Id = GetNextID("tblAccountPayableLines", "AccountPayableLineId", Command)

                ' Only lines with at least one box are inserted; for example, a PO line with Boxes
                ' = 0 leaves the table unchanged.
                If AccountPayableLine.Boxes > 0 Then
                    Command.CommandText = _
                   " INSERT INTO tblAccountPayableLines ( " + _
                   " AccountPayableLineId, " + _
                   " AccountPayableId, " + _
                   " POLineId, " + _
                   " POType, " + _
                   " ExchangeRate, " + _
                   " ReferenceCost, " + _
                   " ReturnedUnits, " + _
                   " CurrencyCode, " + _
                   " Boxes, " + _
                   " Code, " + _
                   " Name, " + _
                   " UnitOfMeasureCode, " + _
                   " Units, " + _
                   " UnitCost, " + _
                   " AccountingAccountTypeId " + _
                   " ) VALUES ( " + _
                   FormatSQLString(AccountPayableLine.Id) + "," + _
                   FormatSQLString(AccountPayableLine.AccountPayableId) + "," + _
                   FormatSQLString(AccountPayableLine.POLineId) + "," + _
                   FormatSQLString(AccountPayableLine.POType) + "," + _
                   FormatSQLString(AccountPayableLine.ExchangeRate) + "," + _
                   FormatSQLString(AccountPayableLine.ReferenceCost) + "," + _
                   FormatSQLString(AccountPayableLine.ReturnedUnits) + "," + _
                   FormatSQLString(AccountPayableLine.CurrencyCode) + "," + _
                   FormatSQLString(AccountPayableLine.Boxes) + "," + _
                   FormatSQLString(AccountPayableLine.Code) + "," + _
                   FormatSQLString(AccountPayableLine.Name) + "," + _
                   FormatSQLString(AccountPayableLine.UnitOfMeasureCode) + "," + _
                   FormatSQLString(AccountPayableLine.Units) + "," + _
                   FormatSQLString(AccountPayableLine.UnitCost) + "," + _
                   FormatSQLString(AccountPayableLine.AccountingAccountTypeId) + _
                   " ) "

                    Command.ExecuteNonQuery()
                End If

            Else
                ' The update rewrites the cost, currency, box, naming, unit and account type
                ' fields. AccountPayableId, POLineId, POType and ReturnedUnits keep their stored
                ' values.
                Command.CommandText = _
                " UPDATE tblAccountPayableLines SET  " + _
                " ExchangeRate = " + FormatSQLString(AccountPayableLine.ExchangeRate) + _
                ", ReferenceCost = " + FormatSQLString(AccountPayableLine.ReferenceCost) + _
                ", CurrencyCode = " + FormatSQLString(AccountPayableLine.CurrencyCode) + _
                ", Boxes = " + FormatSQLString(AccountPayableLine.Boxes) + _
                ", Code = " + FormatSQLString(AccountPayableLine.Code) + _
                ", Name = " + FormatSQLString(AccountPayableLine.Name) + _
                ", UnitOfMeasureCode = " + FormatSQLString(AccountPayableLine.UnitOfMeasureCode) + _
                ", Units = " + FormatSQLString(AccountPayableLine.Units) + _
                ", UnitCost = " + FormatSQLString(AccountPayableLine.UnitCost) + _
                ", AccountingAccountTypeId = " + FormatSQLString(AccountPayableLine.AccountingAccountTypeId) + _
                " WHERE AccountPayableLineId = " + FormatSQLString(AccountPayableLine.Id)

                Command.ExecuteNonQuery()
            End If
            If ContextCommand Is Nothing Then
                Transaction.Commit()
            End If

        Catch ex As Exception
            ' The Id is set to -1 on any failure, the update path included, so a line that already
            ' had a stored Id comes back looking new after an error.
            AccountPayableLine.Id = -1
            If ContextCommand Is Nothing Then
                Transaction.Rollback()
            End If
            Throw ex
        Finally
            If ContextCommand Is Nothing Then
                Connection.Close()
                Transaction.Dispose()
                Command.Dispose()
                Connection.Dispose()
            End If
        End Try

        Return AccountPayableLine
    End Function

#End Region

#Region "Public Methods to fill objects"
    ''' <summary>
    ''' Builds an unsaved payable (Id -1) from a flower purchase order, with one line per PO line,
    ''' ready for SaveAccountPayable to insert. It reads from the database nothing and writes
    ''' nothing itself.
    ''' </summary>
    Public Function FillAccountPayableFromFlowerPurchaseOrder(ByRef FlowerPurchaseOrder As FlowerPurchaseOrder, ByVal CreatedBy As String) As AccountPayable
        Dim oAccountPayable As New AccountPayable
        Dim oAccountPayableLine As AccountPayableLines
        oAccountPayable.Id = -1
        oAccountPayable.POId = FlowerPurchaseOrder.POId
        oAccountPayable.POType = FlowerPurchaseOrder.POType
        oAccountPayable.VendorId = FlowerPurchaseOrder.VendorId
        oAccountPayable.DueDate = FlowerPurchaseOrder.DueDate
        ' Both totals start at zero, so a PO with no lines gives a payable with 0 boxes, an amount
        ' of 0 and no lines. BusinessType is then also never set, because it is assigned inside
        ' the loop.
        Dim AmountToPay As Decimal, BoxesReceived As Integer

        For Each oFlowerPurchaseOrderLine As FlowerPurchaseOrderLine In FlowerPurchaseOrder.Lines
            oAccountPayableLine = New AccountPayableLines
            oAccountPayableLine.Id = -1
            ' AccountPayableId stays -1 here; SaveAccountPayable replaces it with the header's
            ' generated Id when it inserts.
            oAccountPayableLine.AccountPayableId = -1
            oAccountPayableLine.POLineId = oFlowerPurchaseOrderLine.Id
            oAccountPayableLine.POType = FlowerPurchaseOrder.POType
            oAccountPayableLine.ExchangeRate = oFlowerPurchaseOrderLine.ExchangeRate
            oAccountPayableLine.CurrencyCode = "USD"
            oAccountPayableLine.Boxes = oFlowerPurchaseOrderLine.Boxes
            ' BoxesReceived is the sum of the line boxes; for example, lines with 3 and 2 boxes
            ' give 5.
            BoxesReceived += oAccountPayableLine.Boxes
            ' AmountToPay adds Pack times CostPerUnit for each line. For example, Pack 100 at 0.25
            ' plus Pack 50 at 0.40 gives 25 + 20 = 45. Boxes play no part in the amount.
            AmountToPay += (oFlowerPurchaseOrderLine.Pack * oFlowerPurchaseOrderLine.CostPerUnit)
            oAccountPayableLine.Code = "-"
            oAccountPayableLine.Name = oFlowerPurchaseOrderLine.Flower.CompleteName
            oAccountPayableLine.UnitOfMeasureCode = "SM"
            oAccountPayableLine.AccountingAccountTypeId = AccountingAccountTypes.VariableCost
            ' Units and UnitCost copy the same Pack and CostPerUnit used in the total above, so
            ' Units times UnitCost summed over the lines equals AmountToPay.
            oAccountPayableLine.Units = oFlowerPurchaseOrderLine.Pack
            oAccountPayableLine.UnitCost = oFlowerPurchaseOrderLine.CostPerUnit
            oAccountPayable.BusinessType = "Vendor"
            oAccountPayable.Lines.Add(oAccountPayableLine)
        Next
        oAccountPayable.BoxesReceived = BoxesReceived
        oAccountPayable.AmountToPay = AmountToPay
        oAccountPayable.CreatedBy = CreatedBy
        ' DateReceived and DateClosed both take today's date with no time part. SaveAccountPayable
        ' writes DateClosed only on insert, so later updates leave it at this value.
        oAccountPayable.DateReceived = Now.Date
        oAccountPayable.DateClosed = Now.Date
        Return oAccountPayable
    End Function

#End Region
End Class

' Runs back-office stored procedures and returns their results as DataTables. They cover
' physical-inventory reports by stems or boxes, USDA receipt of a purchase-order line, logging of
' printed RFIDs, and flower-move reasons. Each method opens its own connection from
' ConnectionStringBackOffice, so no connection or transaction is shared between calls. USDA
' receipt runs under LockThis and, when the procedure returns an inventory item id, writes it back
' onto the passed line and hands that line to DBManagerInventories for the unique-label queue. A
' print-document structure, a box-type enum and a PO change record are also declared.
Imports JalriNo.Tools.Tools
Imports GenCode128
Imports System.Data.SqlClient
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Math
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess
Imports JalriNo.GS1.Controller
Imports JalriNo.Common.Controller
Imports JalriNo.Common.DAO
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports System.Web.Script.Serialization
Imports System.Drawing
Imports System.Runtime.Serialization.Json
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Integration.Core

Partial Public Class DataManagerInventory
  Inherits DataManagerCommon

#Region "Reports"
  ''' <summary>
  ''' Dates go to the procedure as strings, so any parsing happens in SQL. The read runs inside a
  ''' transaction that is committed after Fill and rolled back if any step in the Try fails.
  ''' </summary>
  Public Function GetReportPhysicalInventoryByStems(ByVal dateFrom As String, ByVal dateTo As String) As DataTable
    Dim _Connection As New SqlConnection(ConnectionStringBackOffice)
    Dim _command As New SqlCommand
    _Connection.Open()
    _command.Connection = _Connection
    Dim _transaction As SqlTransaction = _Connection.BeginTransaction()
    _command.Transaction = _transaction
    ' Allows 500 seconds, far above the 30-second ADO.NET default, because the report query can
    ' run long over wide date ranges.
    _command.CommandTimeout = 500
    Dim _datatable As DataTable
    Try
      _command.CommandType = CommandType.StoredProcedure
      _command.CommandText = "GetReportPhysicalInventoryByStems"
      _command.Parameters.AddWithValue("@BeginDate", dateFrom)
      _command.Parameters.AddWithValue("@EndDate", dateTo)
      Using _Adapter As New SqlDataAdapter(_command)
        _datatable = New DataTable()
        _Adapter.Fill(_datatable)
      End Using
      _transaction.Commit()
    Catch ex As Exception
      ' Rolls back and rethrows, so a caller never receives a partly filled table.
      _transaction.Rollback()
      Throw ex
    Finally
      ' Runs on success and on failure, so the connection is closed even when the rollback path
      ' rethrows.
      _Connection.Close()
      _command.Dispose()
    End Try
    ' Reached only when Fill and Commit both succeeded, because every failure rethrows.
    Return _datatable
  End Function
  ''' <summary>
  ''' Same pattern as the stems report, including the 500-second timeout and the transaction, but
  ''' calls the by-boxes procedure.
  ''' </summary>
  Public Function GetReportPhysicalInventoryByBoxes(ByVal dateFrom As String, ByVal dateTo As String) As DataTable
    Dim _Connection As New SqlConnection(ConnectionStringBackOffice)
    Dim _command As New SqlCommand
    _Connection.Open()
    _command.Connection = _Connection
    Dim _transaction As SqlTransaction = _Connection.BeginTransaction()
    _command.Transaction = _transaction
    _command.CommandTimeout = 500
    Dim _datatable As DataTable
    Try
      _command.CommandType = CommandType.StoredProcedure
      _command.CommandText = "GetReportPhysicalInventoryByBoxes"
      _command.Parameters.AddWithValue("@BeginDate", dateFrom)
      _command.Parameters.AddWithValue("@EndDate", dateTo)
      Using _Adapter As New SqlDataAdapter(_command)
        _datatable = New DataTable()
        _Adapter.Fill(_datatable)
      End Using
      _transaction.Commit()
    Catch ex As Exception
      _transaction.Rollback()
      Throw ex
    Finally
      _Connection.Close()
      _command.Dispose()
    End Try
    Return _datatable
  End Function

#End Region

  Public Function ReceivePOLineByUSDA(USDAPOLine As JalriNo.BusinessEntities.USDAPOLine) As DataTable
    Dim _dataTable As New DataTable()
    Dim manager As New DataAccess.DBManagerInventories(ConnectionStringBackOffice)
    Try
      ' The lock spans both the procedure call and the label-queue hand-off, so receipts made
      ' through this process happen one at a time.
      SyncLock LockThis
        Using _Connection As New SqlClient.SqlConnection(ConnectionStringBackOffice)
          _Connection.Open()
          Using _Command As New SqlClient.SqlCommand("ReceivePOLineByUSDA")
            _Command.Connection = _Connection
            _Command.CommandType = CommandType.StoredProcedure
            _Command.Parameters.AddWithValue("@POLineId", USDAPOLine.POLineId)
            _Command.Parameters.AddWithValue("@USDA", USDAPOLine.USDA)
            _Command.Parameters.AddWithValue("@ZoneId", USDAPOLine.ZoneId)
            _Command.Parameters.AddWithValue("@GrowerCode", USDAPOLine.GrowerCode)
            _Command.Parameters.AddWithValue("@AWB", USDAPOLine.AWB)
            _Command.Parameters.AddWithValue("@IsQualityAccepted", USDAPOLine.IsQualityAccepted)
            Using Adapter As New SqlClient.SqlDataAdapter(_Command)
              Adapter.Fill(_dataTable)
            End Using
          End Using
        End Using

        ' Queues a label only when the first row carries PurchaseOrderInventoryItemId. An empty
        ' result, or one without that column, leaves the line unchanged and queues nothing.
        If _dataTable.Rows.Count > 0 Then
          If _dataTable.Columns.Contains("PurchaseOrderInventoryItemId") Then
            USDAPOLine.PurchaseOrderInventoryItemId = CInt(_dataTable.Rows(0)("PurchaseOrderInventoryItemId"))
            ' If Item is -1, the item id is still written back, for example 42, but no label is
            ' queued. Any other Item value sends the line on.
            If USDAPOLine.Item <> -1 Then
              manager.SendUSDAPOLineToUniqueLabelQueue(USDAPOLine)
            End If
          End If
        End If

      End SyncLock
    Catch ex As Exception
      Throw ex
    End Try

    Return _dataTable
  End Function

  ''' <summary>
  ''' Description: Save RFID printed to avoid duplicates on Setup reprint.
  ''' </summary>
  Public Function SaveLogPrintedRFID(PoLineId As Integer, VendorCode As String)

    ' Records the PO line and vendor code through ExecuteNonQuery and reads no result from the
    ' procedure.
    Using _Connection As New SqlClient.SqlConnection(ConnectionStringBackOffice)
      _Connection.Open()
      Using _Command As New SqlClient.SqlCommand("[Inventory].[SaveLogPrintedRFID]")
        _Command.Connection = _Connection
        _Command.CommandType = CommandType.StoredProcedure
        _Command.Parameters.AddWithValue("@POLineId", PoLineId)
        _Command.Parameters.AddWithValue("@VendorCode", VendorCode)
        _Command.ExecuteNonQuery()
      End Using
    End Using

  End Function

  ''' <summary>
  ''' Description: Get Flower move reason to validate on web method.
  ''' </summary>
  Public Function GetFlowerMoveReasonsValidation() As DataTable

    Dim _table As New DataTable()
    Using _connection As New SqlClient.SqlConnection(ConnectionStringBackOffice)
      ' The command is built on the connection and opened explicitly. The adapter then leaves the
      ' connection open, and the Using blocks close it.
      Using _command As New SqlClient.SqlCommand("dbo.GetFlowerMoveReasonsValidation", _connection)
        _command.CommandType = CommandType.StoredProcedure
        _command.Connection.Open()
        Using _adapter As New SqlClient.SqlDataAdapter()
          _adapter.SelectCommand = _command
          _adapter.Fill(_table)
        End Using

      End Using

    End Using

    Return _table


  End Function

  ''' <summary>
  ''' Holds a print job's document name, output file and data type as strings.
  ''' </summary>
  Private Structure DOC_INFO_1
    Public pDocName As String
    Public pOutputFile As String
    Public pDatatype As String
  End Structure

  ''' <summary>
  ''' All is -1 so it cannot collide with the concrete types 0 through 2.
  ''' </summary>
  Public Enum FlowerBoxTypes As Integer
    Flowers = 0
    Products = 1
    Harvest = 2
    All = -1
  End Enum

  ''' <summary>
  ''' Describes one changed field: its name, the old and new values as strings, and the product it
  ''' belongs to.
  ''' </summary>
  Public Structure POChanges
    Public FieldName As String
    Public OldValue As String
    Public NewValue As String
    Public Product As String
  End Structure
End Class

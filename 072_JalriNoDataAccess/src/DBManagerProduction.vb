' Reads finished-product box rows and their related order data from the database and returns them
' as FinalInventoryBox lists. It also returns a pending-batch string from a database function, the
' boxes-assigned counts for a set of order lines, and ProductionSubTask objects. Each box query
' opens its own SqlConnection, runs a hand-built SELECT and passes every row to
' LoadFinalInventoryBox, which reads fixed column aliases, so each query must produce those
' aliases, even as constants such as CAST(0 AS bit). Boxes reach their parent order either through
' tblWorkOrders or through tblProductionWorkOrderLines, and each query also joins the box's own
' order line to get the current owner order and customer. Reader, connection and command are
' closed in Finally blocks, and database errors are rethrown to the caller.
#Region "Imports"

Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Flowers.DataAccess.DBManagerFlowers
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports JalriNo.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.General.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.DataAccess.DBManagerCommon
Imports JalriNo.General.BusinessEntities

#End Region


Partial Public Class DBManagerProduction
	Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "Constructors"

	''' <summary>
	''' Hands the connection string to the base class; every method here reads it back through
	''' ConnString to open its own connection.
	''' </summary>
	Public Sub New(ByVal ConnectionString As String)
		MyBase.New(ConnectionString)
	End Sub
#End Region

	'CUSTOM SECTION START

#Region "Get Methods"

	''' <summary>
	''' Returns the boxes whose WorkOrderId matches, ordered by BoxId, taking the parent sale order
	''' from the work order's line and the current owner order from the box's own LineId. Joins to
	''' orders and customers are INNER, so a box with a missing line, order or customer row is left
	''' out; store order columns come from a LEFT join and may be null.
	''' </summary>
	Public Function GetWorkOrderBoxes(ByVal WorkOrderId As Int32) As List(Of FinalInventoryBox)
		' Connection and command are created per call and disposed in Finally, so calls share
		' nothing but the connection string.
		Dim ParentConnection As New SqlConnection(ConnString), ParentCommand As New SqlCommand
		Dim DataReader As IDataReader
		Dim strCommand As String
		Dim objList As New List(Of FinalInventoryBox)

		ParentConnection.Open()
		ParentCommand.Connection = ParentConnection
		' ProductionWorkOrderId and ProductionWorkOrderLineId are both filled from the box's
		' WorkOrderId, and AllowPrintBatchShippingLabel is fixed to false, so the loader finds
		' every column it reads. OrderLineId is the box's own LineId here, so
		' ParentSaleOrderLineId and CurrentOwnerSaleOrderLineId get the same value for these rows.
		ParentCommand.CommandText = "SELECT tblFinalProductInventory.*, tblWorkOrders.LineId AS WorkOrderLineId, tblOrderLines.OrderId AS ParentSaleOrderId, " _
									& " tblOrderLines_2.OrderId AS CurrentOwnerSaleOrderId, tblOrders_2.DueDate AS CurrentOwnerSaleOrderDueDate, tblCustomers_2.Name AS CurrentOwnerSaleOrderCustomerName, " _
									& " tblOrders.DueDate AS ParentSaleOrderDueDate, tblCustomers.Name AS ParentSaleOrderCustomerName, tblStoreOrders.StoreOrderId, " _
									& " tblStoreOrders.PONumber, tblOrders.PONumber AS ParentSaleOrderPONumber, tblOrders_2.PONumber AS CurrentOwnerSaleOrderPONumber, tblFinalProductInventory.LineId AS OrderLineId " _
									& ", tblFinalProductInventory.WorkOrderId AS ProductionWorkOrderId, tblFinalProductInventory.WorkOrderId AS ProductionWorkOrderLineId, CAST(0 AS bit) AS AllowPrintBatchShippingLabel" _
									& " FROM tblFinalProductInventory INNER JOIN tblWorkOrders ON tblFinalProductInventory.WorkOrderId = tblWorkOrders.WorkOrderId " _
									& " INNER JOIN tblOrderLines ON tblWorkOrders.LineId = tblOrderLines.LineId INNER JOIN " _
									& " tblOrderLines AS tblOrderLines_2 ON tblFinalProductInventory.LineId = tblOrderLines_2.LineId INNER JOIN " _
									& " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN " _
									& " tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId INNER JOIN " _
									& " tblOrders AS tblOrders_2 ON tblOrderLines_2.OrderId = tblOrders_2.OrderId INNER JOIN " _
									& " tblCustomers AS tblCustomers_2 ON tblOrders_2.CustomerId = tblCustomers_2.CustomerId LEFT OUTER JOIN " _
									& " tblCustomers AS tblCustomers_3 ON tblFinalProductInventory.CustomerId = tblCustomers_3.CustomerId LEFT OUTER JOIN " _
									& " tblStoreOrders ON tblStoreOrders.StoreId = tblFinalProductInventory.CustomerId AND tblStoreOrders.OrderId = tblOrders_2.OrderId " _
									& " WHERE tblFinalProductInventory.WorkOrderId = " & WorkOrderId.ToString() _
									& " ORDER BY tblFinalProductInventory.BoxId "

		Try
			' Each row is mapped as soon as it is read, so a mapping error ends the loop and goes
			' to the Finally with the reader still open.
			DataReader = ParentCommand.ExecuteReader
			Do While DataReader.Read
				objList.Add(LoadFinalInventoryBox(DataReader))
			Loop
		Catch ex As Exception
			Throw ex
		Finally
			' The Nothing check covers the case where ExecuteReader threw before DataReader was
			' assigned.
			If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
				DataReader.Close()
			End If
			ParentConnection.Close()
			ParentConnection.Dispose()
			ParentCommand.Dispose()
		End Try

		Return objList
	End Function

	''' <summary>
	''' Returns the boxes of one production work order line. A box belongs to the line when its
	''' WorkOrderId equals ProductionWorkOrderLineId. The parent sale order is the order of that
	''' production line's OrderLineId, and AllowPrintBatchShippingLabel comes from the database
	''' function GetPrintBatchSettingByWorkOrderLine for the line.
	''' </summary>
	Public Function GetWorkOrderBoxes(ByVal ProductionWorkOrderId As Int32, ByVal ProductionWorkOrderLine As Int32) As List(Of FinalInventoryBox)
		Dim ParentConnection As New SqlConnection(ConnString), ParentCommand As New SqlCommand
		Dim DataReader As IDataReader
		Dim strCommand As String
		Dim objList As New List(Of FinalInventoryBox)

		ParentConnection.Open()
		ParentCommand.Connection = ParentConnection
		' The nested form INNER JOIN tblOrders_2 INNER JOIN tblFinalProductInventory ... ON ... ON
		' first groups the box with its current owner line, order and customer, then attaches that
		' group to the production line on WorkOrderId. Added joins must keep to this nesting of ON
		' clauses.
		ParentCommand.CommandText = " SELECT tblFinalProductInventory.BoxId, tblFinalProductInventory.CompanyId, tblFinalProductInventory.Status, tblFinalProductInventory.DateFinished, " _
									& " tblFinalProductInventory.PalletId, tblFinalProductInventory.DateShipped, tblFinalProductInventory.DateStored, tblFinalProductInventory.LineId, " _
									& " tblFinalProductInventory.CustomerId, tblFinalProductInventory.InPhysicalInventory, tblFinalProductInventory.DateCreated, " _
									& " tblFinalProductInventory.StoredBy, tblFinalProductInventory.AssignedBy, tblFinalProductInventory.ShippedBy, tblFinalProductInventory.DateAssigned, " _
									& " tblFinalProductInventory.ExpectedZoneId, tblOrderLines.OrderId AS ParentSaleOrderId, tblOrderLines_2.OrderId AS CurrentOwnerSaleOrderId, " _
									& " tblOrders_2.DueDate AS CurrentOwnerSaleOrderDueDate, tblCustomers_2.Name AS CurrentOwnerSaleOrderCustomerName, " _
									& " tblOrders.DueDate AS ParentSaleOrderDueDate, tblCustomers.Name AS ParentSaleOrderCustomerName, tblStoreOrders.StoreOrderId, " _
									& " tblStoreOrders.PONumber, tblOrders.PONumber AS ParentSaleOrderPONumber, tblOrders_2.PONumber AS CurrentOwnerSaleOrderPONumber, " _
									& " tblProductionWorkOrderLines.OrderLineId, tblProductionWorkOrderLines.ProductionWorkOrderId, tblProductionWorkOrderLines.ProductionWorkOrderLineId, " _
									& " [dbo].[GetPrintBatchSettingByWorkOrderLine]( tblProductionWorkOrderLines.ProductionWorkOrderLineId ) AS AllowPrintBatchShippingLabel " _
									& " FROM tblOrders INNER JOIN " _
									& " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId INNER JOIN " _
									& " tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId INNER JOIN " _
									& " tblProductionWorkOrderLines ON tblOrderLines.LineId = tblProductionWorkOrderLines.OrderLineId INNER JOIN " _
									& " tblOrders AS tblOrders_2 INNER JOIN " _
									& " tblFinalProductInventory INNER JOIN " _
									& " tblOrderLines AS tblOrderLines_2 ON tblFinalProductInventory.LineId = tblOrderLines_2.LineId ON tblOrders_2.OrderId = tblOrderLines_2.OrderId INNER JOIN " _
									& " tblCustomers AS tblCustomers_2 ON tblOrders_2.CustomerId = tblCustomers_2.CustomerId ON " _
									& "tblProductionWorkOrderLines.ProductionWorkOrderLineId = tblFinalProductInventory.WorkOrderId LEFT OUTER JOIN " _
									& " tblCustomers AS tblCustomers_3 ON tblFinalProductInventory.CustomerId = tblCustomers_3.CustomerId LEFT OUTER JOIN " _
									& " tblStoreOrders ON tblStoreOrders.StoreId = tblFinalProductInventory.CustomerId AND tblStoreOrders.OrderId = tblOrders_2.OrderId " _
									& " WHERE tblProductionWorkOrderLines.ProductionWorkOrderId = " & ProductionWorkOrderId.ToString() _
									& " AND tblProductionWorkOrderLines.ProductionWorkOrderLineId = " & ProductionWorkOrderLine.ToString() _
									& " ORDER BY tblFinalProductInventory.BoxId"

		Try
			' Same read loop as the other box queries: LoadFinalInventoryBox maps each row, in
			' BoxId order.
			DataReader = ParentCommand.ExecuteReader
			Do While DataReader.Read
				objList.Add(LoadFinalInventoryBox(DataReader))
			Loop
		Catch ex As Exception
			Throw ex
		Finally
			If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
				DataReader.Close()
			End If
			ParentConnection.Close()
			ParentConnection.Dispose()
			ParentCommand.Dispose()
		End Try

		Return objList
	End Function

	''' <summary>
	''' Uses the same production-line join as the overload above. It also adds a LEFT join from
	''' Status to tblStorageZones.ZoneId to produce StatusName, and it can filter by status.
	''' </summary>
	Public Function GetWorkOrderFinalBoxesByBoxStatus(ByVal ProductionWorkOrderId As Int32, ByVal ProductionWorkOrderLine As Int32, ByVal BoxStatusId As Integer?) As List(Of FinalInventoryBox)
		Dim ParentConnection As New SqlConnection(ConnString), ParentCommand As New SqlCommand
		Dim DataReader As IDataReader
		Dim strCommand As String
		Dim objList As New List(Of FinalInventoryBox)

		ParentConnection.Open()
		ParentCommand.Connection = ParentConnection
		' PalletId is wrapped in ISNULL so a box without a pallet reads as 0. In the CASE, a null
		' Status gives '[Not Defined]', -2 gives 'Shipped', -1 gives 'In Production', and a value
		' of 0 or more gives the name of the storage zone with that ZoneId.
		ParentCommand.CommandText = " SELECT tblFinalProductInventory.BoxId, tblFinalProductInventory.CompanyId, tblFinalProductInventory.Status, tblFinalProductInventory.DateFinished, " _
									& " ISNULL(tblFinalProductInventory.PalletId, 0) AS PalletId, tblFinalProductInventory.DateShipped, tblFinalProductInventory.DateStored, tblFinalProductInventory.LineId, " _
									& " tblFinalProductInventory.CustomerId, tblFinalProductInventory.InPhysicalInventory, tblFinalProductInventory.DateCreated, " _
									& " tblFinalProductInventory.StoredBy, tblFinalProductInventory.AssignedBy, tblFinalProductInventory.ShippedBy, tblFinalProductInventory.DateAssigned, " _
									& " tblFinalProductInventory.ExpectedZoneId, tblOrderLines.OrderId AS ParentSaleOrderId, tblOrderLines_2.OrderId AS CurrentOwnerSaleOrderId, " _
									& " tblOrders_2.DueDate AS CurrentOwnerSaleOrderDueDate, tblCustomers_2.Name AS CurrentOwnerSaleOrderCustomerName, " _
									& " tblOrders.DueDate AS ParentSaleOrderDueDate, tblCustomers.Name AS ParentSaleOrderCustomerName, tblStoreOrders.StoreOrderId, " _
									& " tblStoreOrders.PONumber, tblOrders.PONumber AS ParentSaleOrderPONumber, tblOrders_2.PONumber AS CurrentOwnerSaleOrderPONumber, " _
									& " tblProductionWorkOrderLines.OrderLineId, tblProductionWorkOrderLines.ProductionWorkOrderId, tblProductionWorkOrderLines.ProductionWorkOrderLineId, " _
									& " CASE WHEN dbo.tblFinalProductInventory.Status IS NULL " _
									& " THEN '[Not Defined]' WHEN dbo.tblFinalProductInventory.Status = - 2 THEN 'Shipped' WHEN dbo.tblFinalProductInventory.Status = - 1 THEN 'In Production' " _
									& " WHEN dbo.tblFinalProductInventory.Status >= 0 THEN dbo.tblStorageZones.Name WHEN dbo.tblFinalProductInventory.Status = 0 THEN '[Not Defined]' END AS StatusName, " _
									& " [dbo].[GetPrintBatchSettingByWorkOrderLine]( tblProductionWorkOrderLines.ProductionWorkOrderLineId ) AS AllowPrintBatchShippingLabel " _
									& " FROM tblOrders INNER JOIN " _
									& " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId INNER JOIN " _
									& " tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId INNER JOIN " _
									& " tblProductionWorkOrderLines ON tblOrderLines.LineId = tblProductionWorkOrderLines.OrderLineId INNER JOIN " _
									& " tblOrders AS tblOrders_2 INNER JOIN " _
									& " tblFinalProductInventory INNER JOIN " _
									& " tblOrderLines AS tblOrderLines_2 ON tblFinalProductInventory.LineId = tblOrderLines_2.LineId ON tblOrders_2.OrderId = tblOrderLines_2.OrderId INNER JOIN " _
									& " tblCustomers AS tblCustomers_2 ON tblOrders_2.CustomerId = tblCustomers_2.CustomerId ON " _
									& "tblProductionWorkOrderLines.ProductionWorkOrderLineId = tblFinalProductInventory.WorkOrderId LEFT OUTER JOIN " _
									& " tblStorageZones ON tblFinalProductInventory.Status = tblStorageZones.ZoneId LEFT OUTER JOIN " _
									& " tblCustomers AS tblCustomers_3 ON tblFinalProductInventory.CustomerId = tblCustomers_3.CustomerId LEFT OUTER JOIN " _
									& " tblStoreOrders ON tblStoreOrders.StoreId = tblFinalProductInventory.CustomerId AND tblStoreOrders.OrderId = tblOrders_2.OrderId " _
									& " WHERE tblProductionWorkOrderLines.ProductionWorkOrderId = " & ProductionWorkOrderId.ToString() _
									& " AND tblProductionWorkOrderLines.ProductionWorkOrderLineId = " & ProductionWorkOrderLine.ToString()

		' Nothing means no status filter. -2 and -1 match exactly, and any other value selects
		' every box with Status >= 0: passing 5 or 0 both return all boxes with a zone status, not
		' only zone 5.
		If BoxStatusId IsNot Nothing Then
			If BoxStatusId = -2 Then
				ParentCommand.CommandText += " And tblFinalProductInventory.Status = -2"
			ElseIf BoxStatusId = -1 Then
				ParentCommand.CommandText += " And tblFinalProductInventory.Status = -1"
			Else
				ParentCommand.CommandText += " And tblFinalProductInventory.Status >= 0"
			End If
		End If

		' ORDER BY is appended only after the optional AND clause, so that the filter stays part
		' of the WHERE.
		ParentCommand.CommandText += " ORDER BY tblFinalProductInventory.BoxId"

		Try
			DataReader = ParentCommand.ExecuteReader
			Do While DataReader.Read
				objList.Add(LoadFinalInventoryBox(DataReader))
			Loop
		Catch ex As Exception
			Throw ex
		Finally
			If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
				DataReader.Close()
			End If
			ParentConnection.Close()
			ParentConnection.Dispose()
			ParentCommand.Dispose()
		End Try

		Return objList
	End Function

	''' <summary>
	''' Returns the text of the scalar database function GetPendingBoxesPrintingBatch for the given
	''' production work order and line, or an empty string when the scalar result is Nothing.
	''' </summary>
	Public Function GetPendingBoxesPrintingBatch(ByVal ProductionWorkOrderId As Int32, ByVal ProductionWorkOrderLine As Int32) As String
		Dim result As String = String.Empty
		Dim sql As String = String.Empty

		' Both ids are formatted straight into the SQL as integers; for example 15 and 3 give
		' SELECT [dbo].[GetPendingBoxesPrintingBatch](15, 3).
		sql = String.Format("SELECT [dbo].[GetPendingBoxesPrintingBatch]({0}, {1})", ProductionWorkOrderId, ProductionWorkOrderLine)

		Try
			Dim returnValue As Object
			returnValue = MyBase.ExecuteScalar(sql)

			' When the first call returns a value, the scalar is run a second time and that
			' result's text is returned. A DBNull result turns into an empty string through
			' ToString.
			If Not IsNothing(returnValue) Then result = MyBase.ExecuteScalar(sql).ToString
		Catch ex As Exception
			Throw
		End Try

		Return result
	End Function

	''' <summary>
	''' Retrieve records from tblFinalProductInventory(Boxes) table with sorting (single sorting only)
	''' </summary>
	''' <param name="SaleOrderLineId">Sale order line Id</param>
	''' <param name="SortBy"></param>
	''' <param name="SortMode">Asc or Desc</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function GetImportedFinalInventoryBoxes(ByVal SaleOrderLineId As Int32, ByVal SortBy As String, ByVal SortMode As String) As List(Of FinalInventoryBox)
		' Lists the boxes whose current LineId is the given sale order line but whose WorkOrderId
		' is not one of that line's own tblWorkOrders rows, so they were produced under work
		' orders of other lines. Results come back in the caller's chosen column order.
		Dim ParentConnection As New SqlConnection(ConnString), ParentCommand As New SqlCommand
		Dim DataReader As IDataReader
		Dim strCommand As String
		Dim objList As New List(Of FinalInventoryBox)

		' SortBy is placed into ORDER BY as text, so it must consist only of letters, digits,
		' underscores, dots and square brackets, such as tblFinalProductInventory.BoxId or
		' [DateCreated]. Nothing, an empty string or anything with a space or quote throws
		' ArgumentException.
		If SortBy Is Nothing OrElse Not Regex.IsMatch(SortBy, "^[A-Za-z0-9_\.\[\]]+$") Then
			Throw New ArgumentException("Invalid sort column.", "SortBy")
		End If
		' SortMode is trimmed and compared ignoring case. " desc " gives DESC; anything else,
		' including Nothing (which Trim turns into an empty string) or "descending", gives ASC.
		Dim sortDirection As String = If(String.Equals(Trim(SortMode), "DESC", StringComparison.OrdinalIgnoreCase), "DESC", "ASC")

		ParentConnection.Open()
		ParentCommand.Connection = ParentConnection
		' OrderLineId here is tblWorkOrders.LineId, the line of the work order that produced the
		' box. LineId, which feeds CurrentOwnerSaleOrderLineId, is fixed by the WHERE to
		' SaleOrderLineId, so the two differ for every row returned.
		ParentCommand.CommandText = "Select tblFinalProductInventory.*, tblWorkOrders.LineId As WorkOrderLineId, tblOrderLines.OrderId As ParentSaleOrderId, " _
									& " tblOrderLines_2.OrderId As CurrentOwnerSaleOrderId, tblOrders_2.DueDate As CurrentOwnerSaleOrderDueDate, tblCustomers_2.Name As CurrentOwnerSaleOrderCustomerName, " _
									& " tblOrders.DueDate As ParentSaleOrderDueDate, tblCustomers.Name As ParentSaleOrderCustomerName, tblStoreOrders.StoreOrderId, " _
									& " tblStoreOrders.PONumber, tblOrders.PONumber As ParentSaleOrderPONumber, tblOrders_2.PONumber As CurrentOwnerSaleOrderPONumber, " _
									& " tblWorkOrders.LineId As OrderLineId, tblFinalProductInventory.WorkOrderId As ProductionWorkOrderLineId, CAST(0 As bit) As AllowPrintBatchShippingLabel " _
									& " FROM tblFinalProductInventory INNER JOIN tblWorkOrders On tblFinalProductInventory.WorkOrderId = tblWorkOrders.WorkOrderId " _
									& " INNER JOIN tblOrderLines On tblWorkOrders.LineId = tblOrderLines.LineId INNER JOIN " _
									& " tblOrderLines As tblOrderLines_2 On tblFinalProductInventory.LineId = tblOrderLines_2.LineId INNER JOIN " _
									& " tblOrders On tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN " _
									& " tblCustomers On tblOrders.CustomerId = tblCustomers.CustomerId INNER JOIN " _
									& " tblOrders As tblOrders_2 On tblOrderLines_2.OrderId = tblOrders_2.OrderId INNER JOIN " _
									& " tblCustomers As tblCustomers_2 On tblOrders_2.CustomerId = tblCustomers_2.CustomerId LEFT OUTER JOIN " _
									& " tblCustomers As tblCustomers_3 On tblFinalProductInventory.CustomerId = tblCustomers_3.CustomerId LEFT OUTER JOIN " _
									& " tblStoreOrders On tblStoreOrders.StoreId = tblFinalProductInventory.CustomerId And tblStoreOrders.OrderId = tblOrders_2.OrderId " _
									& " WHERE tblFinalProductInventory.LineId = " & SaleOrderLineId.ToString() _
									& " And tblFinalProductInventory.WorkOrderId Not In" _
										 & "(Select WorkOrderId FROM tblWorkOrders WHERE LineId = " & SaleOrderLineId.ToString() & ") " _
									 & " ORDER BY " & SortBy & " " & sortDirection

		Try
			DataReader = ParentCommand.ExecuteReader
			Do While DataReader.Read
				objList.Add(LoadFinalInventoryBox(DataReader))
			Loop
		Catch ex As Exception
			Throw ex
		Finally
			If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
				DataReader.Close()
			End If
			ParentConnection.Close()
			ParentConnection.Dispose()
			ParentCommand.Dispose()
		End Try

		Return objList
	End Function

	''' <summary>
	''' Retrieve records from tblFinalProductInventory(Boxes) table with sorting (single sorting only)
	''' </summary>
	''' <param name="SaleOrderLineId">Sale order line Id</param>
	''' <param name="SortBy"></param>
	''' <param name="SortMode">Asc or Desc</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function PWOGetImportedFinalInventoryBoxes(ByVal SaleOrderLineId As Int32, ByVal SortBy As String, ByVal SortMode As String) As List(Of FinalInventoryBox)
		' Makes the same selection as GetImportedFinalInventoryBoxes, but through
		' tblProductionWorkOrderLines. It returns the boxes on the given line whose WorkOrderId is
		' not any ProductionWorkOrderLineId of that line, and takes the parent order from the
		' production line's OrderLineId. Rows are ordered by BoxId.
		Dim ParentConnection As New SqlConnection(ConnString), ParentCommand As New SqlCommand
		Dim DataReader As IDataReader
		Dim strCommand As String
		Dim objList As New List(Of FinalInventoryBox)

		ParentConnection.Open()
		ParentCommand.Connection = ParentConnection
		' AllowPrintBatchShippingLabel is computed by GetPrintBatchSettingByWorkOrderLine for the
		' box's producing line, not fixed to false as in the tblWorkOrders variant.
		ParentCommand.CommandText = " Select tblProductionWorkOrderLines.OrderLineId As WorkOrderLineId, tblOrderLines.OrderId As ParentSaleOrderId, " _
									& " tblProductionWorkOrderLines.OrderLineId, tblProductionWorkOrderLines.ProductionWorkOrderLineId, " _
									& " [dbo].[GetPrintBatchSettingByWorkOrderLine]( tblProductionWorkOrderLines.ProductionWorkOrderLineId ) As AllowPrintBatchShippingLabel, " _
									& " tblOrderLines_2.OrderId As CurrentOwnerSaleOrderId, " _
									& " tblOrders_2.DueDate As CurrentOwnerSaleOrderDueDate, tblCustomers_2.Name As CurrentOwnerSaleOrderCustomerName, " _
									& " tblOrders.DueDate As ParentSaleOrderDueDate, tblCustomers.Name As ParentSaleOrderCustomerName, tblStoreOrders.StoreOrderId, " _
									& " tblStoreOrders.PONumber, tblOrders.PONumber As ParentSaleOrderPONumber, tblOrders_2.PONumber As CurrentOwnerSaleOrderPONumber, " _
									& " tblFinalProductInventory.* FROM tblFinalProductInventory INNER JOIN " _
									& " tblProductionWorkOrderLines On tblFinalProductInventory.WorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderLineId INNER JOIN " _
									& " tblOrderLines On tblProductionWorkOrderLines.OrderLineId = tblOrderLines.LineId INNER JOIN " _
									& " tblOrderLines As tblOrderLines_2 On tblFinalProductInventory.LineId = tblOrderLines_2.LineId INNER JOIN " _
									& " tblOrders On tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN " _
									& " tblCustomers On tblOrders.CustomerId = tblCustomers.CustomerId INNER JOIN " _
									& " tblOrders As tblOrders_2 On tblOrderLines_2.OrderId = tblOrders_2.OrderId INNER JOIN " _
									& " tblCustomers As tblCustomers_2 On tblOrders_2.CustomerId = tblCustomers_2.CustomerId LEFT OUTER JOIN " _
									& " tblCustomers As tblCustomers_3 On tblFinalProductInventory.CustomerId = tblCustomers_3.CustomerId LEFT OUTER JOIN " _
									& " tblStoreOrders On tblStoreOrders.StoreId = tblFinalProductInventory.CustomerId And tblStoreOrders.OrderId = tblOrders_2.OrderId " _
									& " WHERE (tblFinalProductInventory.LineId = " & SaleOrderLineId.ToString() & " ) And (tblFinalProductInventory.WorkOrderId Not In " _
									& " (Select ProductionWorkOrderLineId " _
									& " FROM tblProductionWorkOrderLines " _
									& " WHERE (OrderLineId = " & SaleOrderLineId.ToString() & "))) " _
									& " ORDER BY tblFinalProductInventory.BoxId "

		Try
			' A mapping or query error ends the loop; the Finally closes the reader and connection
			' before the error reaches the caller.
			DataReader = ParentCommand.ExecuteReader
			Do While DataReader.Read
				objList.Add(LoadFinalInventoryBox(DataReader))
			Loop
		Catch ex As Exception
			Throw ex
		Finally
			If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
				DataReader.Close()
			End If
			ParentConnection.Close()
			ParentConnection.Dispose()
			ParentCommand.Dispose()
		End Try

		Return objList
	End Function

	' Mixed datareader.
	Protected Function LoadFinalInventoryBox(ByVal DataReader As IDataReader) As FinalInventoryBox
		' Maps one reader row to a FinalInventoryBox by column name. Every calling query must
		' expose the names read here, such as OrderLineId, ProductionWorkOrderLineId,
		' AllowPrintBatchShippingLabel and PalletId, because a missing column makes the reader
		' throw and ends the caller's loop.
		Dim objCustomersDBManager As New DBManagerCustomers(ConnString)
		Dim objBox As New FinalInventoryBox

		' These columns are assigned directly with implicit conversion, so they must hold non-null
		' values; columns that come from LEFT joins go through Cast below.
		objBox.Id = DataReader("BoxId")
		objBox.CreationDate = DataReader("DateCreated")
		objBox.ParentSaleOrderId = DataReader("ParentSaleOrderId")
		objBox.ParentSaleOrderDueDate = DataReader("ParentSaleOrderDueDate")
		objBox.ParentSaleOrderCustomerName = DataReader("ParentSaleOrderCustomerName").ToString()
		objBox.ParentSaleOrderLineId = DataReader("OrderLineId")
		objBox.ParentWorkOrderId = DataReader("ProductionWorkOrderLineId")
		objBox.CurrentOwnerSaleOrderId = DataReader("CurrentOwnerSaleOrderId")
		objBox.CurrentOwnerSaleOrderLineId = DataReader("LineId")
		objBox.CurrentOwnerSaleOrderCustomerName = DataReader("CurrentOwnerSaleOrderCustomerName").ToString()
		objBox.CurrentOwnerSaleOrderDueDate = DataReader("CurrentOwnerSaleOrderDueDate")
		' StoreOrderId and the PO numbers are converted through the inherited Cast helper with
		' their target type codes, because the store order columns come from a LEFT join.
		objBox.StoreOrderId = Cast(DataReader("StoreOrderId"), TypeCode.Int32, False)
		objBox.PONumber = Cast(DataReader("PONumber"), TypeCode.String, False)
		objBox.ParentSaleOrderPONumber = Cast(DataReader("ParentSaleOrderPONumber"), TypeCode.String, False)
		objBox.CurrentOwnerSaleOrderPONumber = Cast(DataReader("CurrentOwnerSaleOrderPONumber"), TypeCode.String, False)
		objBox.AllowPrintBatchShippingLabel = DataReader("AllowPrintBatchShippingLabel")
		objBox.PalletId = DataReader("PalletId")

		' A box with no CustomerId gets no store. Otherwise GetCustomerItemList runs one extra
		' lookup per box while the caller's reader is still open.
		If DataReader("CustomerId") Is DBNull.Value Then
			objBox.BoxStore = Nothing
		Else
			objBox.BoxStore = objCustomersDBManager.GetCustomerItemList(DataReader("CustomerId"))
		End If

		' Only GetWorkOrderFinalBoxesByBoxStatus selects StatusName. For the other queries,
		' reading the absent column throws, which is caught here and leaves StatusName empty.
		Try
			objBox.StatusName = Cast(DataReader("StatusName"), TypeCode.String, False)
		Catch ex As Exception
			objBox.StatusName = ""
		End Try

		Return objBox
	End Function

	''' <summary>
	''' Get total number of boxes assigned for a sales order record
	''' </summary>
	''' <param name="SaleOrderLineIds"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function GetBoxesAssigned(ByVal SaleOrderLineIds As List(Of Int32)) As List(Of Int32)
		Dim ParentConnection As New SqlConnection(ConnString), ParentCommand As New SqlCommand
		Dim DataReader As SqlDataReader
		Dim objList As New List(Of Int32)
		Dim strIds As String

		' An empty input returns Nothing rather than an empty list, so callers need a Nothing
		' check.
		If SaleOrderLineIds.Count = 0 Then Return Nothing

		For Each id As Integer In SaleOrderLineIds
			' strIds starts as Nothing, which VB concatenation treats as empty, so {12, 7, 30}
			' builds "12,7,30,".
			strIds += id.ToString & ","
		Next

		' Drops the trailing comma left by the loop, giving "12,7,30" for the IN list.
		If (strIds.Length > 0) Then strIds = strIds.Substring(0, strIds.Length - 1)

		ParentConnection.Open()
		ParentCommand.Connection = ParentConnection
		ParentCommand.CommandText = " Select BoxesAssigned FROM tblOrderLines" _
									 & " WHERE LineId In(" & strIds & ")" _
									 & " ORDER BY LineId ASC "

		Try
			DataReader = ParentCommand.ExecuteReader
			Do While DataReader.Read
				objList.Add(DataReader("BoxesAssigned"))
			Loop
		Catch ex As Exception
			objList = Nothing
			Throw ex
		Finally
			If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
				DataReader.Close()
			End If
			ParentConnection.Close()
			ParentConnection.Dispose()
			ParentCommand.Dispose()
		End Try

		Return objList
	End Function

#End Region

#Region "Load Methods"

	''' <summary>
	''' Maps a row holding ProductionSubTaskId, ProductionTaskId, Name and Active to a
	''' ProductionSubTask, converting each value through Cast with its type code.
	''' </summary>
	Public Function LoadProductionSubTask(ByVal DataReader As IDataReader) As ProductionSubTask
		Dim objProductionSubTask As New ProductionSubTask

		objProductionSubTask.Id = Cast(DataReader("ProductionSubTaskId"), TypeCode.Int32, False)
		objProductionSubTask.ProductionTaskId = Cast(DataReader("ProductionTaskId"), TypeCode.Int32, False)
		objProductionSubTask.Name = Cast(DataReader("Name"), TypeCode.String, False)
		objProductionSubTask.Active = Cast(DataReader("Active"), TypeCode.Boolean, False)

		Return objProductionSubTask
	End Function

#End Region

	'CUSTOM SECTION END

End Class

' Persists sale-order data: per-store box counts on an order line, order and line lookups,
' product-model enrichment of order lines, and weekly sales consensus approvals per store. The box
' update writes the store's row, recomputes the line's total boxes and its weighted average Price
' and CustomerPrice from all store rows, records a modification report item, and adds a store
' order for the store when the sale order lacks one, all on one connection and transaction. The
' consensus methods insert or delete approval rows, either singly or in batches that walk parallel
' lists by a shared index inside one transaction.
Imports GalviNor.Core
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Tools

Partial Public Class DBManagerSales
	Inherits Common.DataAccess.DBManagerCommon

#Region " Sale Orders "


	''' <summary>
	''' Every statement below runs on the same command, so it shares one connection and transaction.
	''' When the requested count equals the stored one, nothing after the two lookups runs.
	''' </summary>
	Public Sub UpdateStoreOrderLineBoxes(ByVal StoreId As Integer, ByVal LineId As Integer, ByVal Boxes As Integer, ByVal UpdatedBy As String)
		Dim _Conn As New System.Data.SqlClient.SqlConnection(ConnString)
		Dim _Transaction As System.Data.SqlClient.SqlTransaction
		Dim _Command As New System.Data.SqlClient.SqlCommand
		Dim _ModificationReportItem As BusinessEntities.ModificationReportItem
		Dim _ModificationReportItems As New System.Collections.Generic.List(Of JalriNo.BusinessEntities.ModificationReportItem)
		Dim _PrevBoxes As Integer
		Dim _Boxes As Integer
		Dim _NewPrice As Double
		Dim _OrderId As Integer
		Dim _IsUpdate As Boolean

		_Conn.Open()
		_Transaction = _Conn.BeginTransaction
		_Command.Connection = _Conn
		_Command.Transaction = _Transaction

		Try

			_Command.CommandText = "SELECT Boxes FROM tblOrderLinesAndCustomers WHERE LineId = " & _
			 LineId.ToString & " AND CustomerId = " & StoreId.ToString

			' True when a row exists, even if its Boxes is NULL. Otherwise the insert branch
			' is taken.
			_IsUpdate = Not _Command.ExecuteScalar() Is Nothing

			' The same SELECT runs again to read the value. No row returns Nothing, which converts
			' to 0. A NULL Boxes returns DBNull, which fails to convert and is caught as 0. So a
			' request of 0 boxes for a store with no row or a NULL row writes nothing.
			Try
				_PrevBoxes = _Command.ExecuteScalar
			Catch ex As Exception
				_PrevBoxes = 0
			End Try

			If _PrevBoxes <> Boxes Then

				If _IsUpdate Then
					_Command.CommandText = _
					 " UPDATE tblOrderLinesAndCustomers SET " + _
					 " Boxes = " + Boxes.ToString + ", " + _
					 " DateModified = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()), " + _
					 " ModifiedBy = " + FormatSQLString(UpdatedBy) + _
					 " WHERE LineId = " + LineId.ToString + " AND CustomerId = " + StoreId.ToString
				Else

					' A new store row starts with OriginalBoxes equal to the requested Boxes and a
					' Price of 0.
					_Command.CommandText = _
					 "INSERT INTO tblOrderLinesAndCustomers (LineId, CustomerId, Boxes, OriginalBoxes, Price, DateCreated, CreatedBy) " + _
					 " VALUES(" + LineId.ToString + "," + StoreId.ToString + "," + Boxes.ToString + "," + _
					 Boxes.ToString + ",0,GETDATE()," + FormatSQLString(UpdatedBy) + ")"

				End If


				_Command.ExecuteNonQuery()

				' Runs after the store row is written, so the line's Boxes becomes the sum over
				' all store rows including the new value. ISNULL gives 0 when the line has no
				' store rows.
				_Command.CommandText = _
				" UPDATE tblOrderLines SET " & _
				" Boxes = " & _
				"(SELECT ISNULL(SUM(Boxes),0) FROM tblOrderLinesAndCustomers WHERE LineId = " & LineId.ToString & _
				")" & _
				" WHERE LineId = " & LineId.ToString

				_Command.ExecuteNonQuery()

				_Command.CommandText = "SELECT ISNULL(SUM(Boxes),0) FROM tblOrderLinesAndCustomers WHERE LineId = " & LineId.ToString

				Try
					_Boxes = _Command.ExecuteScalar
				Catch ex As Exception
					_Boxes = 0
				End Try

				' Weighted average price over stores. For example, 10 boxes at 2.0 and 30 boxes at
				' 4.0 give (20 + 120) / 40 = 3.5. Rows with a NULL Price drop out of the SUM. If
				' every product is NULL, the DBNull result fails to convert and is caught as 0.
				_Command.CommandText = "SELECT SUM(ISNULL(Boxes,0) * Price) FROM tblOrderLinesAndCustomers WHERE LineId = " & LineId.ToString

				Try
					_NewPrice = _Command.ExecuteScalar
				Catch ex As Exception
					_NewPrice = 0
				End Try

				' Guards the division: a line whose store rows total zero boxes gets a price of 0.
				If _Boxes > 0 Then
					_NewPrice = _NewPrice / _Boxes
				Else
					_NewPrice = 0
				End If

				' InvariantCulture keeps a period as the decimal separator in the SQL text
				' whatever the thread culture is.
				_Command.CommandText = "UPDATE tblOrderLines SET Price = " & _NewPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & " WHERE LineId = " & LineId.ToString

				_Command.ExecuteNonQuery()

				' CustomerPrice is averaged the same way, divided by the same box total. Products
				' where Boxes or CustomerPrice is NULL are skipped by SUM.
				_Command.CommandText = "SELECT SUM(Boxes * CustomerPrice) FROM tblOrderLinesAndCustomers WHERE LineId = " & LineId.ToString

				Try
					_NewPrice = _Command.ExecuteScalar
				Catch ex As Exception
					_NewPrice = 0
				End Try

				If _Boxes > 0 Then
					_NewPrice = _NewPrice / _Boxes
				Else
					_NewPrice = 0
				End If

				_Command.CommandText = "UPDATE tblOrderLines SET CustomerPrice = " & _NewPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & " WHERE LineId = " & LineId.ToString

				_Command.ExecuteNonQuery()


				' The line's order id becomes the report item's Id. SaveModificationReportItems
				' gets the open connection and transaction, so the audit row commits or rolls back
				' with the box change.
				_Command.CommandText = "SELECT OrderId FROM tblOrderLines WHERE LineId = " & LineId.ToString

				_OrderId = _Command.ExecuteScalar

				_ModificationReportItem = New BusinessEntities.ModificationReportItem

				_ModificationReportItem.Id = _OrderId
				_ModificationReportItem.CreatedBy = UpdatedBy
				_ModificationReportItem.FieldName = "Boxes"
				_ModificationReportItem.StoreId = StoreId
				_ModificationReportItem.LineId = LineId
				' OldValue is 0 when the store had no row or a NULL count, because of the fallback
				' above.
				_ModificationReportItem.OldValue = _PrevBoxes
				_ModificationReportItem.NewValue = Boxes

				_ModificationReportItems.Add(_ModificationReportItem)

				SaveModificationReportItems(_OrderId, _ModificationReportItems, _Conn, _Transaction)


				Dim _LocalOrderId As Integer
				Dim _StoreOrder As JalriNo.BusinessEntities.StoreOrder
				Dim _SaleOrder As BusinessEntities.SaleOrder

				_Command.CommandText = "SELECT OrderId FROM tblOrderLines WHERE LineId = " & LineId.ToString

				_LocalOrderId = _Command.ExecuteScalar

				_StoreOrder = New BusinessEntities.StoreOrder

				' Loads the full sale order so its existing store orders can be checked for this
				' store.
				_SaleOrder = GetSaleOrder(_LocalOrderId, "")

				_StoreOrder.SaleOrderId = _LocalOrderId
				_StoreOrder.StoreId = StoreId
				_StoreOrder.CreationDate = Date.Now
				_StoreOrder.CreatedBy = UpdatedBy
				_StoreOrder.TotalBoxes = Boxes

				' A store order is added only when no existing store order belongs to this store,
				' so repeated updates for the same store add none. SaveStoreOrders receives the
				' transactional command, so its writes join the same transaction.
				If (From t As JalriNo.BusinessEntities.ThinStoreOrder In _SaleOrder.StoreOrders Where t.Store.Id = StoreId Select t.Store.Id).Count = 0 Then
					_SaleOrder.StoreOrders.Add(_StoreOrder)

					SaveStoreOrders(_SaleOrder, _Command)

				End If

				' Commits the store row, line aggregates, report item and any new store order
				' together.
				_Transaction.Commit()

			End If

		Catch ex As Exception
			' Any failure undoes every write above before the exception is rethrown. The Finally
			' block closes the connection in both cases.
			_Transaction.Rollback()
			Throw ex
		Finally
			_Conn.Close()
			_Command.Dispose()
		End Try

	End Sub


	''' <summary>
	''' Returns every column of the order rows matching OrderId, built as SQL text and read through
	''' GetDataTable.
	''' </summary>
	Public Function GetSaleOrderById(OrderId As Integer) As DataTable

		Dim _Conn As New System.Data.SqlClient.SqlConnection(ConnString)
		Dim _Command As New System.Data.SqlClient.SqlCommand
		Dim _Query As String
		Dim _DBDataReader As System.Data.SqlClient.SqlDataReader

		_Query = "SELECT * FROM tblOrders "
		_Query = _Query & " WHERE OrderId = " & OrderId.ToString

		Return GetDataTable(_Query, 3600)

	End Function

	''' <summary>
	''' Gives one row per store order on the line's order. The LEFT JOIN keeps stores that have no
	''' row for this line, with NULL Boxes, Price and the other per-store columns. CustomerId is
	''' taken from the store order's StoreId. Temporary store orders sort first, then by
	''' StoreOrderId.
	''' </summary>
	Public Function GetSaleOrderLineStores_2(LineId As Integer) As DataTable

		Dim _Conn As New System.Data.SqlClient.SqlConnection(ConnString)
		Dim _Command As New System.Data.SqlClient.SqlCommand
		Dim _Query As String

		_Query = " SELECT tblOrderLinesAndCustomers.LineId, tblStoreOrders.StoreId AS CustomerId, tblOrderLinesAndCustomers.Boxes, tblOrderLinesAndCustomers.Price, tblOrderLinesAndCustomers.ExternalSequenceNumber, tblOrderLinesAndCustomers.GoalUnits,tblOrderLinesAndCustomers.BoxesInvoiced "
		_Query = _Query & " FROM  tblStoreOrders INNER JOIN "
		_Query = _Query & " tblOrders ON tblStoreOrders.OrderId = tblOrders.OrderId INNER JOIN "
		_Query = _Query & " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN "
		_Query = _Query & " tblOrderLinesAndCustomers ON tblOrderLines.LineId = tblOrderLinesAndCustomers.LineId AND "
		_Query = _Query & " tblStoreOrders.StoreId = tblOrderLinesAndCustomers.CustomerId "
		_Query = _Query & " WHERE tblOrderLines.LineId = " & LineId.ToString

		_Query = _Query & " ORDER BY tblStoreOrders.IsTemporary DESC, tblStoreOrders.StoreOrderId ASC "

		Return GetDataTable(_Query, 3600)

	End Function

	''' <summary>
	''' Returns all columns of every line belonging to the given order.
	''' </summary>
	Public Function GetSaleOrderLinesByOrderId(OrderId As Integer) As DataTable

		Dim _Conn As New System.Data.SqlClient.SqlConnection(ConnString)
		Dim _Command As New System.Data.SqlClient.SqlCommand
		Dim _Query As String
		Dim _DBDataReader As System.Data.SqlClient.SqlDataReader

		_Query = "SELECT * FROM tblOrderLines "
		_Query = _Query & " WHERE OrderId = " & OrderId.ToString

		Return GetDataTable(_Query, 3600)

	End Function

	''' <summary>
	''' Returns the ids of the customer's orders due today or later. GlobalCompanyId -1 reads from
	''' the default connection; any other value uses that company's connection string. The customer
	''' itself is always looked up through the default connection.
	''' </summary>
	Public Function GetSaleOrderIds(ByVal GlobalCompanyId As Integer, ByVal CustomerId As Integer) As List(Of Integer)

		Dim _DBManagerCustomers As New DBManagerCustomers(ConnString)
		Dim _Conn As New System.Data.SqlClient.SqlConnection(IIf(GlobalCompanyId = -1, ConnString, GetConnectionString(GlobalCompanyId)))
		Dim _Command As New System.Data.SqlClient.SqlCommand
		Dim _Query As String
		Dim _DBDataReader As System.Data.SqlClient.SqlDataReader
		Dim _SaleOrderIds As List(Of Integer)

		Dim _Customer As ThinCustomer

		_SaleOrderIds = New List(Of Integer)

		_Customer = _DBManagerCustomers.GetThinCustomer(CustomerId)

		_Query = " SELECT OrderId FROM tblOrders "

		' A found customer whose ForeignId is not -1 is matched by ForeignId. For example,
		' customer 12 with ForeignId 340 filters on CustomerId = 340. Otherwise the given
		' CustomerId is used as is.
		If Not _Customer Is Nothing Then
			_Query += " WHERE CustomerId = " + IIf(_Customer.ForeignId <> -1, _Customer.ForeignId.ToString, CustomerId.ToString)
		Else
			_Query = _Query & " WHERE CustomerId = " & CustomerId.ToString
		End If

		' The cutoff is midnight at the start of the current local date, formatted with the
		' invariant culture as yyyyMMdd so the text does not depend on the thread culture.
		_Query = _Query & " AND DueDate >= '" & Now.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"

		' Ids come back in InvoiceId order.
		_Query = _Query & " ORDER BY InvoiceId ASC "

		Try
			_Conn.Open()
			_Command.Connection = _Conn
			_Command.CommandText = _Query

			_DBDataReader = _Command.ExecuteReader

			While _DBDataReader.Read

				_SaleOrderIds.Add(Integer.Parse(_DBDataReader("OrderId")))

			End While

		Finally
			If Not _DBDataReader Is Nothing Then _DBDataReader.Close()
			_Conn.Close()
			_Conn.Dispose()
			_Command.Dispose()
		End Try

		Return _SaleOrderIds

	End Function

	''' <summary>
	''' Changes the given lines in place and returns the same list. Nothing changes unless the
	''' active product model is ProductComponents.
	''' </summary>
	Public Function SetSaleOrderLinesProductsDesignLifeCycle(ByVal SaleOrderLines As List(Of JalriNo.BusinessEntities.SaleOrderLine)) As List(Of JalriNo.BusinessEntities.SaleOrderLine)

		Dim _DBManagerProducts As New Products.DataAccess.DBManagerProducts(ConnString)
		Dim _ActiveProductModel As ActiveProductModel
		Dim _ModelComponentIds As List(Of Integer)

		_ActiveProductModel = _DBManagerProducts.GetActiveProductModel

		Dim _ModelProduct As JalriNo.Products.BusinessEntities.Product

		For Each _SaleOrderLine As JalriNo.BusinessEntities.SaleOrderLine In SaleOrderLines

			If _ActiveProductModel = ActiveProductModel.ProductComponents Then

				_ModelComponentIds = New List(Of Integer)

				_ModelComponentIds.Add(_SaleOrderLine.Product.Id)

				' Replaces the line's product with the first instance found for its id under
				' "MultiStore". The Pack, the original recipe id and the combo flag are then
				' copied from that instance.
				_SaleOrderLine.Product = _DBManagerProducts.GetProductInstances(_ModelComponentIds, "MultiStore").FirstOrDefault

				_SaleOrderLine.Pack = _SaleOrderLine.Product.Pack

				_SaleOrderLine.OriginalRecipeId = _SaleOrderLine.Product.Id
				_SaleOrderLine.OriginalRecipeIsCombo = _SaleOrderLine.Product.IsCombo

				' For a combo, UPCProducts is rebuilt from the full product's recipe components,
				' one specification per component.
				If _SaleOrderLine.Product.IsCombo Then

					Dim _Counter As Integer

					_Counter = 0

					_ModelProduct = _DBManagerProducts.GetProduct(_SaleOrderLine.Product.Id, Nothing, True)

					_SaleOrderLine.UPCProducts = New List(Of JalriNo.Products.BusinessEntities.ProductSpecification)

					For Each _RecipeComponent As JalriNo.Products.BusinessEntities.ThinRecipeComponent In _ModelProduct.RecipeComponents

						' Declared as Object, so the Pack and Product assignments below are
						' resolved at run time.
						Dim _Product As Object = New JalriNo.Products.BusinessEntities.ThinProduct
						Dim _UPCProductSpecification As Object = New JalriNo.Products.BusinessEntities.ProductSpecification

						FillFromThinObject(_RecipeComponent.Recipe, _Product)

						' Each component's pack is set to the component's quantity inside the
						' combo, not to the recipe's own pack.
						_Product.Pack = _RecipeComponent.Quantity

						_UPCProductSpecification.Product = _Product

						_Counter += 1

						_SaleOrderLine.UPCProducts.Add(_UPCProductSpecification)

					Next

				End If

			End If

		Next

		Return SaleOrderLines

	End Function
	''' <summary>
	''' Inserts one approval row for a customer group, store, year, period and week. It uses its own
	''' connection and no transaction, and any error is rethrown after the Finally block closes the
	''' connection.
	''' </summary>
	Public Sub ApproveConsensus(ByVal CustomerGroupId As Integer, ByVal StoreId As Integer, ByVal Year As Integer, ByVal Period As Integer, ByVal PeriodWeek As Integer, ByVal ApprovedBy As String)
		Dim _Conn As New System.Data.SqlClient.SqlConnection(ConnString)
		Dim _Command As New System.Data.SqlClient.SqlCommand

		_Conn.Open()
		_Command.Connection = _Conn

		Try
			_Command.CommandText = _
			 " INSERT INTO tblCustomerGroupWeeklySalesConsensusApprovals ( " + _
			 " CustomerGroupId, " + _
			 " StoreId, " + _
			 " Year, " + _
			 " Period, " + _
			 " PeriodWeek, " + _
			 " CreatedBy " + _
			 " ) VALUES (" + FormatSQLString(CustomerGroupId) + ", " + _
			  FormatSQLString(StoreId) + ", " + _
			  FormatSQLString(Year) + ", " + _
			  FormatSQLString(Period) + ", " + _
			  FormatSQLString(PeriodWeek) + ", " + _
			  FormatSQLString(ApprovedBy) + " )"
			_Command.ExecuteNonQuery()
		Catch ex As Exception
			Throw ex
		Finally
			_Conn.Close()
			_Command.Dispose()
			_Conn.Dispose()
		End Try

	End Sub

	''' <summary>
	''' StoreIds, Periods and Weeks are parallel lists: the i-th store is paired with the i-th
	''' period and week. For example, stores {5, 8}, periods {3, 3} and weeks {1, 2} insert (5, 3,
	''' 1) and (8, 3, 2). CustomerGroupId and Year apply to every row. Periods and Weeks need at
	''' least as many items as StoreIds, or indexing fails.
	''' </summary>
	Public Sub ApproveAllConsensus(CustomerGroupId As Integer, StoreIds As List(Of Integer), Year As Integer, Periods As List(Of Integer), Weeks As List(Of Integer), ApprovedBy As String)
		Dim _Conn As New System.Data.SqlClient.SqlConnection(ConnString)
		Dim _Transaction As System.Data.SqlClient.SqlTransaction
		Dim _Command As New System.Data.SqlClient.SqlCommand
		Dim _StoreId As Integer
		Dim _Period As Integer
		Dim _Week As Integer

		Dim _Index As Integer = 0

		_Conn.Open()
		_Command.Connection = _Conn

		Try
			' One transaction covers the whole batch, so any failed insert or index also discards
			' the rows already inserted.
			_Transaction = _Conn.BeginTransaction
			_Command.CommandType = CommandType.Text
			_Command.Transaction = _Transaction

			For Each _StoreId In StoreIds
				_Period = Periods(_Index).ToString
				_Week = Weeks(_Index).ToString

				_Command.CommandText = _
			 " INSERT INTO tblCustomerGroupWeeklySalesConsensusApprovals ( " + _
			 " CustomerGroupId, " + _
			 " StoreId, " + _
			 " Year, " + _
			 " Period, " + _
			 " PeriodWeek, " + _
			 " CreatedBy " + _
			 " ) VALUES (" + FormatSQLString(CustomerGroupId) + ", " + _
			  FormatSQLString(_StoreId) + ", " + _
			  FormatSQLString(Year) + ", " + _
			  FormatSQLString(_Period) + ", " + _
			  FormatSQLString(_Week) + ", " + _
			  FormatSQLString(ApprovedBy) + " )"
				_Command.ExecuteNonQuery()

				' Advances the shared index so the next store picks up its own period and week.
				_Index = _Index + 1

			Next

			_Transaction.Commit()

		Catch ex As Exception
			_Transaction.Rollback()
			Throw ex
		Finally
			_Command.Dispose()
			_Transaction.Dispose()
			_Conn.Close()
			_Conn.Dispose()
		End Try

	End Sub
	''' <summary>
	''' Deletes the approval rows for the store, year, period and week across every customer group,
	''' since CustomerGroupId is not in the filter. When no row matches, nothing is deleted and no
	''' error is raised.
	''' </summary>
	Public Sub DisapproveConsensus(ByVal StoreId As Integer, ByVal Year As Integer, ByVal Period As Integer, ByVal PeriodWeek As Integer)
		Dim _Conn As New System.Data.SqlClient.SqlConnection(ConnString)
		Dim _Command As New System.Data.SqlClient.SqlCommand

		_Conn.Open()
		_Command.Connection = _Conn

		Try
			_Command.CommandText = _
			  " DELETE FROM tblCustomerGroupWeeklySalesConsensusApprovals " + _
			  " WHERE StoreId = " + FormatSQLString(StoreId) + _
			  " AND Year = " + FormatSQLString(Year) + _
			  " AND Period = " + FormatSQLString(Period) + _
			  " AND PeriodWeek = " + FormatSQLString(PeriodWeek)
			_Command.ExecuteNonQuery()
		Catch ex As Exception
			Throw ex
		Finally
			_Conn.Close()
			_Command.Dispose()
			_Conn.Dispose()
		End Try

	End Sub

	''' <summary>
	''' Removes approvals for parallel lists of stores, periods and weeks, with the same pairing by
	''' index as ApproveAllConsensus. All deletes commit together or are rolled back together.
	''' </summary>
	Public Sub DisapproveAllConsensus(StoreIds As List(Of Integer), Year As Integer, Periods As List(Of Integer), Weeks As List(Of Integer))
		Dim _Conn As New System.Data.SqlClient.SqlConnection(ConnString)
		Dim _Transaction As System.Data.SqlClient.SqlTransaction
		Dim _Command As New System.Data.SqlClient.SqlCommand
		Dim _StoreId As Integer
		Dim _Period As Integer
		Dim _Week As Integer

		Dim _Index As Integer = 0

		_Conn.Open()
		_Command.Connection = _Conn

		Try
			_Transaction = _Conn.BeginTransaction
			_Command.CommandType = CommandType.Text
			_Command.Transaction = _Transaction

			For Each _StoreId In StoreIds
				_Period = Periods(_Index).ToString
				_Week = Weeks(_Index).ToString

				_Command.CommandText = _
					 " DELETE FROM tblCustomerGroupWeeklySalesConsensusApprovals " + _
					 " WHERE StoreId = " + FormatSQLString(_StoreId) + _
					 " AND Year = " + FormatSQLString(Year) + _
					 " AND Period = " + FormatSQLString(_Period) + _
					 " AND PeriodWeek = " + FormatSQLString(_Week)
				_Command.ExecuteNonQuery()

				_Index = _Index + 1

			Next

			_Transaction.Commit()

		Catch ex As Exception
			_Transaction.Rollback()
			Throw ex
		Finally
			_Command.Dispose()
			_Transaction.Dispose()
			_Conn.Close()
			_Conn.Dispose()
		End Try

	End Sub
#End Region


End Class

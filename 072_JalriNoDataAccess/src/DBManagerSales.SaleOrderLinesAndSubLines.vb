' Reads sale order lines and their sub-lines from SQL Server into entity objects.
' LoadThinSaleOrderLine maps the current row of an open reader to a ThinSaleOrderLine. It fetches
' the product, category and combo components through a DBManagerProducts built on the same
' connection string, and gets UPC labels and farm comments from other methods of this class. Each
' Get method opens its own SqlConnection, builds the SQL text and passes rows to a loader. Its
' Finally block closes the reader, connection and command. The list-based lookups join the given
' ids into an IN clause, and the DataTable variant returns raw view rows instead of entities.
Option Explicit On 


Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports System.Text.RegularExpressions
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Tools
Imports JalriNo.General.DataAccess
Partial Public Class DBManagerSales
	Inherits DBManagerCommon


#Region "Protected Methods"


	''' <summary>
	''' The caller owns the reader and must have already positioned it on a row; this method only
	''' reads columns and never advances or closes it.
	''' </summary>
	Protected Function LoadThinSaleOrderLine(ByVal DataReader As IDataReader) As ThinSaleOrderLine
		Dim SaleOrderLine As New ThinSaleOrderLine
		Dim manager As New DBManagerProducts(ConnString)

		SaleOrderLine.Id = DataReader("LineId").ToString().Trim()
		SaleOrderLine.OrderId = DataReader("OrderId").ToString().Trim()
		SaleOrderLine.Pack = DataReader("Pack").ToString().Trim()
		' The column text is converted numerically to the enum, so the stored value must be a
		' number and not an enum member name.
		SaleOrderLine.PackUnit = CType(DataReader("PackUnit").ToString().Trim(), EnumPackUnits)
		SaleOrderLine.Price = DataReader("Price").ToString().Trim()
		SaleOrderLine.ProductName = DataReader("Name").ToString().Trim()
		SaleOrderLine.BoxCode = DataReader("BoxCode").ToString().Trim()
		SaleOrderLine.Boxes = Cast(DataReader("Boxes"), TypeCode.Int32, False)
		SaleOrderLine.StemsPerBunch = Cast(DataReader("StemsPerBunch"), TypeCode.Single, False)
		SaleOrderLine.BoxesAssigned = Cast(DataReader("BoxesAssigned"), TypeCode.Int32, False)
		SaleOrderLine.BoxesProjected = Cast(DataReader("BoxesProjected"), TypeCode.Int32, False)

		' Product stays Nothing when RecipeId is null, and both the UPC box label and the combo
		' expansion below depend on that.
		If DataReader("RecipeId") IsNot DBNull.Value Then
			SaleOrderLine.Product = manager.GetThinProduct(DataReader("RecipeId"))
		End If

		SaleOrderLine.SKU = DataReader("Slot").ToString().Trim()
		If SaleOrderLine.Product IsNot Nothing Then
			SaleOrderLine.UPCBox = LoadUPCLabel(DataReader, SaleOrderLine.Product.IsCombo)
		Else
			SaleOrderLine.UPCBox = Nothing
		End If

		SaleOrderLine.VendorCode = DataReader("VendorCode").ToString()
		SaleOrderLine.CustomerPackUnit = Cast(DataReader("CustomerPackUnit"), TypeCode.Int32, False)
		' Farm comments come from a separate lookup keyed by the line id just read, so Id must be
		' set before this call.
		SaleOrderLine.FarmComments = GetFarmComments(SaleOrderLine.Id)

		SaleOrderLine.ExternalSequenceNumber = Cast(DataReader("ExternalSequenceNumber"), TypeCode.Int32, False)
		SaleOrderLine.Comments = CStr(Cast(DataReader("Comments"), TypeCode.String, False))
		SaleOrderLine.UPCLabelType = CStr(Cast(DataReader("UPCLabelType"), TypeCode.String, False))
		SaleOrderLine.MiscCode = CStr(Cast(DataReader("MiscCode"), TypeCode.String, False))

		SaleOrderLine.UPCText1 = CStr(Cast(DataReader("UPCText1"), TypeCode.String, False))
		SaleOrderLine.FoodCode = CStr(Cast(DataReader("FoodCode"), TypeCode.String, False))
		SaleOrderLine.LastDateModified = Cast(DataReader("LastDateModified"), TypeCode.DateTime, False)

		If DataReader("FullBoxes") IsNot DBNull.Value Then
			SaleOrderLine.FullBoxes = CType(Cast(DataReader("FullBoxes"), TypeCode.Decimal, False), Decimal)
		End If

		If DataReader("BoxesToProduced") IsNot DBNull.Value Then
			SaleOrderLine.BoxesToProduced = CInt(Cast(DataReader("BoxesToProduced"), TypeCode.Int32, False))
		End If

		If DataReader("SleeveCode") IsNot DBNull.Value Then
			SaleOrderLine.SleeveCode = DataReader("SleeveCode").ToString()
		End If

		' A null ParentKitId is stored as -1, so callers test for -1 rather than for a missing
		' value.
		If DataReader("ParentKitId") IsNot DBNull.Value Then
			SaleOrderLine.ParentKitId = CInt(DataReader("ParentKitId"))
		Else
			SaleOrderLine.ParentKitId = -1
		End If

		SaleOrderLine.CustomerUnitOfMeasure = CStr(Cast(DataReader("CustomerUnitOfMeasure"), TypeCode.String, False))
		SaleOrderLine.CustomerQuantity = Cast(DataReader("CustomerQuantity"), TypeCode.Decimal, False)
		SaleOrderLine.CustomerUnitPrice = Cast(DataReader("CustomerUnitPrice"), TypeCode.Decimal, False)
		SaleOrderLine.Bunches = CDec(TryParse(DataReader("Bunches"), TypeCode.Decimal, False))
		SaleOrderLine.ProductKitComponentId = CInt(Cast(DataReader("ProductKitComponentId"), TypeCode.Int32, False))
		SaleOrderLine.OriginalRecipeId = CInt(Cast(DataReader("OriginalRecipeId"), TypeCode.Int32, False))
		SaleOrderLine.OriginalRecipeIsCombo = CBool(Cast(DataReader("OriginalRecipeIsCombo"), TypeCode.Boolean, False))
		SaleOrderLine.UPCBase = CStr(Cast(DataReader("UPCBase"), TypeCode.String, False))
		SaleOrderLine.StemsReturned = CInt(Cast(DataReader("StemsReturned"), TypeCode.Int32, False))

		' For a combo, the full product is loaded with its recipe components. Each component
		' becomes a ProductSpecification whose Pack is the component quantity and whose UPC label
		' is read from the reader by position. For components A (qty 6) and B (qty 4), entry 0
		' gets Pack 6 with label index 0, and entry 1 gets Pack 4 with label index 1. The
		' component order therefore has to match the order of the label columns.
		If Not SaleOrderLine.Product Is Nothing AndAlso SaleOrderLine.Product.IsCombo Then
			Dim Cont As Integer = 0
			Dim ProductDB As Product = manager.GetProduct(SaleOrderLine.Product.Id, Nothing, True)
			Dim oCombo As ProductSpecification
			Dim rComp As ThinRecipeComponent
			Dim oProd As ThinProduct
			SaleOrderLine.UPCProducts = New List(Of ProductSpecification)
			For Each rComp In ProductDB.RecipeComponents
				oProd = New ThinProduct
				oCombo = New ProductSpecification
				FillFromThinObject(rComp.Recipe, oProd)
				oProd.Pack = rComp.Quantity
				oCombo.Product = oProd
				oCombo.UPCLabel = LoadComboProductComponentUPCLabel(DataReader, Cont)
				Cont += 1
				SaleOrderLine.UPCProducts.Add(oCombo)
			Next
		End If

		' These columns exist only in some queries. The schema check lets the same loader serve
		' all of them, and an absent column leaves the property at its default.
		If DataReader.GetSchemaTable().Select("ColumnName='ProductCategoryId'").Length > 0 Then
			If (DataReader("ProductCategoryId") IsNot DBNull.Value) Then
				SaleOrderLine.ProductCategory = manager.GetProductCategory(CInt(DataReader("ProductCategoryId")))
			Else
				SaleOrderLine.ProductCategory = Nothing
			End If
		End If

		If DataReader.GetSchemaTable().Select("ColumnName='UnitOfMeasure'").Length > 0 Then
			SaleOrderLine.UnitOfMeasure = CStr(Cast(DataReader("UnitOfMeasure"), TypeCode.String, False))
		End If

		If DataReader.GetSchemaTable().Select("ColumnName='LastExternalModificationDate'").Length > 0 Then
			SaleOrderLine.LastExternalModificationDate = Cast(DataReader("LastExternalModificationDate"), TypeCode.DateTime, False)
		End If

		Return SaleOrderLine
	End Function
#End Region

	''' <summary>
	''' When no line matches, the caller receives a new empty SaleOrderLine rather than Nothing.
	''' </summary>
	Public Function GetLastSoldSaleOrderLine(ProductGettingMode As ProductGettingMode, CustomerId As Integer, UpcNumber As String) As SaleOrderLine
		Dim Connection As New SqlConnection(ConnString)
		Dim Command As New SqlCommand
		Dim DataReader As SqlDataReader = Nothing
		Dim SalesOrderLine As New SaleOrderLine

		Connection.Open()
		Command.Connection = Connection

		Try
			' Matches the customer's lines on the first 12 characters of UPC only, and TOP 1 with
			' ORDER BY LineId DESC picks the row with the highest LineId.
			Command.CommandText = " SELECT TOP 1 * FROM [dbo].[tblOrderLines]  WHERE " +
								 "Substring(UPC,1,12) = @UpcNumber " +
								 "AND OrderId IN(SELECT OrderId FROM tblOrders WHERE CustomerId = @CustomerId) "
			' Values are bound as parameters instead of being concatenated. Trim is called on
			' UpcNumber, so a Nothing argument throws before the query runs.
			Command.Parameters.AddWithValue("@UpcNumber", UpcNumber.Trim())
			Command.Parameters.AddWithValue("@CustomerId", CustomerId)

			Command.CommandText += " ORDER BY LineId DESC "

			DataReader = Command.ExecuteReader
			If DataReader.Read Then
				SalesOrderLine = LoadSaleOrderLine(DataReader)
			End If
		Catch ex As Exception
			Throw ex
		Finally
			If (DataReader IsNot Nothing) AndAlso Not (DataReader.IsClosed) Then
				DataReader.Close()
				DataReader.Dispose()
			End If

			Connection.Close()
			Connection.Dispose()
			Command.Dispose()
		End Try

		Return SalesOrderLine
	End Function

	''' <summary>
	''' Returns Nothing when no sub-line has the given id, because SubLine is only assigned after a
	''' successful Read.
	''' </summary>
	Public Function GetSaleOrderSubLine(ByVal OrderSubLineId As Integer) As SaleOrderSubLine
		Dim Connection As New SqlConnection(ConnString)
		Dim Command As New SqlCommand
		Dim DataReader As SqlDataReader
		Dim SubLine As SaleOrderSubLine

		Connection.Open()
		Command.Connection = Connection

		' The id is an Integer, so the concatenated SQL can only contain digits and an optional
		' minus sign.
		Command.CommandText = "SELECT * FROM [dbo].[tblOrderSubLines] WHERE OrderSubLineId = " + OrderSubLineId.ToString

		Try
			DataReader = Command.ExecuteReader
			If DataReader.Read Then
				SubLine = LoadSaleOrderSubLine(DataReader)
			End If

		Catch ex As Exception
			Throw ex
		Finally
			If (DataReader IsNot Nothing) AndAlso Not (DataReader.IsClosed) Then
				DataReader.Close()
				DataReader.Dispose()
			End If
			Connection.Close()
			Connection.Dispose()
			Command.Dispose()
		End Try

		Return SubLine
	End Function

	''' <summary>
	''' LineIds must contain at least one id. The loop builds "5,9," from [5, 9], and Remove drops
	''' the trailing comma to give "5,9" for the IN clause.
	''' </summary>
	Public Function GetSaleOrderSubLines(ByVal LineIds As List(Of Integer)) As List(Of SaleOrderSubLine)
		Dim Connection As New SqlConnection(ConnString)
		Dim Command As New SqlCommand
		Dim DataReader As SqlDataReader
		Dim SubLines As New List(Of SaleOrderSubLine)
		Dim ListOfIds As String
		Command.Connection = Connection

		For Each LineId In LineIds
			ListOfIds += LineId.ToString() + ","
		Next
		ListOfIds = ListOfIds.Remove(ListOfIds.Length - 1, 1)

		Try
			' Unlike the other lookups, this one opens the connection inside Try, so an open
			' failure still runs the Finally cleanup.
			Connection.Open()
			Command.CommandText = "SELECT * FROM [tblOrderSubLines] WHERE LineId IN (" + ListOfIds + ") ORDER BY LineId ASC "

			DataReader = Command.ExecuteReader
			While DataReader.Read
				SubLines.Add(LoadSaleOrderSubLine(DataReader))
			End While
		Catch ex As Exception
			Throw ex
		Finally
			If (DataReader IsNot Nothing) AndAlso Not (DataReader.IsClosed) Then
				DataReader.Close()
				DataReader.Dispose()
			End If
			Connection.Close()
			Connection.Dispose()
			Command.Dispose()
		End Try

		Return SubLines
	End Function

	''' <summary>
	''' Sub-lines of a single line come back in OrderSubLineId order, and the list is empty when the
	''' line has none.
	''' </summary>
	Public Function GetSaleOrderSubLines(ByVal LineId As Integer) As List(Of SaleOrderSubLine)
		Dim Connection As New SqlConnection(ConnString)
		Dim Command As New SqlCommand
		Dim DataReader As SqlDataReader
		Dim SubLines As New List(Of SaleOrderSubLine)

		Connection.Open()
		Try
			Command.Connection = Connection
			Command.CommandText = " SELECT * FROM [dbo].[tblOrderSubLines] WHERE LineId = " + LineId.ToString() + " ORDER BY OrderSubLineId ASC "

			DataReader = Command.ExecuteReader
			While DataReader.Read
				SubLines.Add(LoadSaleOrderSubLine(DataReader))
			End While
		Catch ex As Exception
			Throw ex
		Finally
			If (DataReader IsNot Nothing) AndAlso Not (DataReader.IsClosed) Then
				DataReader.Close()
				DataReader.Dispose()
			End If
			Connection.Close()
			Connection.Dispose()
			Command.Dispose()
		End Try

		Return SubLines
	End Function

	''' <summary>
	''' Reads from the qryOrderSubLines view and returns untyped rows. The sort text is validated
	''' before being concatenated into the SQL.
	''' </summary>
	Public Function GetSaleOrderSubLinesDataTable(ByVal LineIds As List(Of Integer), sortBy As String, sortMode As String) As DataTable
		Dim Command As String
		Dim ListOfIds As String

		For Each LineId In LineIds
			ListOfIds += LineId.ToString() + ","
		Next
		ListOfIds = ListOfIds.Remove(ListOfIds.Length - 1, 1)

		' sortBy may only contain word characters, brackets, dots, whitespace and commas, so a
		' multi-column list such as "[Boxes] , LineId" is accepted.
		If Not String.IsNullOrEmpty(sortBy) AndAlso Not Regex.IsMatch(sortBy, "^[\w\[\]\.\s,]+$") Then
			Throw New ArgumentException("Invalid sort column.", "sortBy")
		End If
		' sortMode must be ASC or DESC in any letter case, with optional surrounding spaces. An
		' empty sortMode passes this check.
		If Not String.IsNullOrEmpty(sortMode) AndAlso Not Regex.IsMatch(sortMode, "^\s*(ASC|DESC)\s*$", RegexOptions.IgnoreCase) Then
			Throw New ArgumentException("Invalid sort mode.", "sortMode")
		End If

		Command = "SELECT * FROM [qryOrderSubLines] WHERE LineId IN ( " + ListOfIds + ")"
		' Ordering is added only when sortBy contains something other than whitespace. If sortMode
		' is empty, SQL Server's default ascending order applies, and a sortMode given without a
		' sortBy is ignored.
		If Not String.IsNullOrWhiteSpace(sortBy) Then
			Command += " ORDER BY " + sortBy + " " + sortMode
		End If

		Return GetDataTable(Command, 900)
	End Function

End Class

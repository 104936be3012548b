' Builds one standing-order request line object from the row the data reader is currently on.
' Plain columns are copied through DBManagerCommon.Cast or direct conversions, and a few optional
' columns are read only when the reader's schema lists them. Related data is then fetched with
' further per-row calls keyed by the line Id: the thin product, vendors, rejected comments,
' approval status and line boxes. The caller must already have positioned the reader on a row,
' because this method never advances it.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.General.DataAccess

Partial Public Class DBManagerSales
	Inherits DBManagerCommon

	''' <summary>
	''' Columns read without a schema check must be present in the result set, or indexing the
	''' reader fails; only the checked columns below may be absent.
	''' </summary>
	Protected Function LoadSORequestLine(ByVal DataReader As IDataReader) As StandingOrderRequestLine
		Dim RequestLine As New StandingOrderRequestLine
		' A new products manager sharing this connection string is created on each call. Each row
		' with a RecipeId therefore costs one extra product query.
		Dim dbMgrProd As New JalriNo.Products.DataAccess.DBManagerProducts(Me.ConnString)
		RequestLine.Id = CInt(DataReader("StandingOrderRequestLineId"))
		RequestLine.StandingOrderRequestId = CInt(DataReader("StandingOrderRequestId"))
		' Product stays Nothing when RecipeId is null, and the VendorCode step further down
		' depends on that.
		If DataReader("RecipeId") IsNot DBNull.Value Then RequestLine.Product = dbMgrProd.GetThinProduct(DataReader("RecipeId"))
		RequestLine.ExternalSequenceNumber = CInt(DBManagerCommon.Cast(DataReader("ItemNumber"), TypeCode.Int32, False))
		RequestLine.ProductName = DataReader("Name").ToString().Trim()
		RequestLine.BoxCode = DataReader("BoxCode").ToString().Trim()
		' A null Slot becomes an empty string, so callers never see Nothing here.
		If DataReader("Slot") IsNot DBNull.Value Then RequestLine.Slot = DataReader("Slot").ToString().Trim() Else RequestLine.Slot = String.Empty
		' UPCBox is created for every line, so its members can be read even when both UPC columns
		' are null and Number and Name keep their defaults.
		RequestLine.UPCBox = New UPCLabel
		If DataReader("UPC") IsNot DBNull.Value Then RequestLine.UPCBox.Number = DBManagerCommon.Cast(DataReader("UPC"), TypeCode.String, False).Trim()
		If DataReader("UPCName") IsNot DBNull.Value Then RequestLine.UPCBox.Name = DBManagerCommon.Cast(DataReader("UPCName"), TypeCode.String, False).Trim()

		' The schema check lets this loader serve queries that omit PullDateTitle, PullDate or
		' RetailPrice. When a column is missing, the property keeps the UPCLabel default instead
		' of being set to an empty string.
		If DataReader.GetSchemaTable().Select("ColumnName='PullDateTitle'").Length > 0 Then
			If DataReader("PullDateTitle") IsNot DBNull.Value Then
				RequestLine.UPCBox.PullDateTitle = DBManagerCommon.Cast(DataReader("PullDateTitle"), TypeCode.String, True)
			Else
				RequestLine.UPCBox.PullDateTitle = String.Empty
			End If
		End If

		If DataReader.GetSchemaTable().Select("ColumnName='PullDate'").Length > 0 Then
			If DataReader("PullDate") IsNot DBNull.Value Then
				RequestLine.UPCBox.PullDate = DBManagerCommon.Cast(DataReader("PullDate"), TypeCode.String, True)
			Else
				RequestLine.UPCBox.PullDate = String.Empty
			End If
		End If

		'retail price
		If DataReader.GetSchemaTable().Select("ColumnName='RetailPrice'").Length > 0 Then
			If DataReader("RetailPrice") IsNot DBNull.Value Then
				RequestLine.UPCBox.RetailPrice = DBManagerCommon.Cast(DataReader("RetailPrice"), TypeCode.String, True)
			Else
				RequestLine.UPCBox.RetailPrice = String.Empty
			End If
		End If

		RequestLine.Boxes = CInt(DBManagerCommon.Cast(DataReader("Boxes"), TypeCode.Int32, False))
		' Pack and Price are parsed from the column text rather than passed through Cast, so these
		' columns must hold numeric text.
		RequestLine.Pack = CInt(DataReader("Pack").ToString().Trim())
		RequestLine.Stems = CInt(DBManagerCommon.Cast(DataReader("Stems"), TypeCode.Int32, False))
		If DataReader("CostUnit") IsNot DBNull.Value Then RequestLine.CostUnit = CInt(DBManagerCommon.Cast(DataReader("CostUnit"), TypeCode.Int32, False))
		RequestLine.Price = CDbl(DataReader("Price").ToString().Trim())
		RequestLine.Amount = CDec(DBManagerCommon.Cast(DataReader("Amount"), TypeCode.Decimal, False))
		RequestLine.DesiredStartDate = DBManagerCommon.Cast(DataReader("DesiredStartDate"), TypeCode.DateTime, True)
		RequestLine.ReleaseDate = DBManagerCommon.Cast(DataReader("ReleaseDate"), TypeCode.DateTime, True)
        If DataReader("DefaultVendorId") IsNot DBNull.Value Then RequestLine.DefaultVendorId = DBManagerCommon.Cast(DataReader("DefaultVendorId"), TypeCode.Int32, False)
        ' Vendors are looked up with the Id assigned at the top of the method, so that assignment
        ' has to come first.
        RequestLine.OrderLineVendors = Me.GetSORequestLineVendors(RequestLine.Id)
		If RequestLine.Product IsNot Nothing Then
			RequestLine.VendorCode = RequestLine.Product.IntegrationCode
		Else
			RequestLine.VendorCode = String.Empty
		End If

        ' CreationDate and CreatedBy are set only when the query selects them; otherwise they keep
        ' their defaults.
        If DataReader.GetSchemaTable().Select("ColumnName='CreationDate'").Length > 0 Then RequestLine.CreationDate = DBManagerCommon.Cast(DataReader("CreationDate"), TypeCode.DateTime, False)
        If DataReader.GetSchemaTable().Select("ColumnName='CreatedBy'").Length > 0 Then RequestLine.CreatedBy = DBManagerCommon.Cast(DataReader("CreatedBy"), TypeCode.String, False)

        RequestLine.ModificationDate = DBManagerCommon.Cast(DataReader("ModificationDate"), TypeCode.DateTime, True)
        RequestLine.ModifiedBy = DBManagerCommon.Cast(DataReader("ModifiedBy"), TypeCode.String, True)
        If DataReader("FarmComments") IsNot DBNull.Value Then RequestLine.FarmComments = DBManagerCommon.Cast(DataReader("FarmComments"), TypeCode.String, False) Else RequestLine.FarmComments = String.Empty
		If DataReader("Comments") IsNot DBNull.Value Then RequestLine.LineComment = DBManagerCommon.Cast(DataReader("Comments"), TypeCode.String, False) Else RequestLine.LineComment = String.Empty
		If DataReader("CommentsUC") IsNot DBNull.Value Then RequestLine.CommentsUC = DBManagerCommon.Cast(DataReader("CommentsUC"), TypeCode.String, False) Else RequestLine.CommentsUC = String.Empty
		If DataReader("CommentsVC") IsNot DBNull.Value Then RequestLine.CommentsVC = DBManagerCommon.Cast(DataReader("CommentsVC"), TypeCode.String, False) Else RequestLine.CommentsVC = String.Empty
		RequestLine.ChangeReasonId = CInt(DBManagerCommon.Cast(DataReader("ChangeReasonId"), TypeCode.Int32, False))
		RequestLine.ChangeTypeId = CInt(DBManagerCommon.Cast(DataReader("ChangeTypeId"), TypeCode.Int32, False))
		RequestLine.BoxesAccepted = CInt(DBManagerCommon.Cast(DataReader("BoxesAccepted"), TypeCode.Int32, False))
        RequestLine.BoxesApproved = CInt(DBManagerCommon.Cast(DataReader("BoxesApproved"), TypeCode.Int32, False))
        RequestLine.BoxesRejected = CInt(DBManagerCommon.Cast(DataReader("BoxesRejected"), TypeCode.Int32, False))
		RequestLine.BoxesRejectedCentral = CInt(DBManagerCommon.Cast(DataReader("BoxesRejectedCentral"), TypeCode.Int32, False))
		' Approved boxes take priority when positive. For example, Approved 8 and Accepted 12
		' gives 8, while Approved 0 and Accepted 12 gives 12.
		RequestLine.ActualBoxes = If(RequestLine.BoxesApproved > 0, RequestLine.BoxesApproved, RequestLine.BoxesAccepted)

        RequestLine.RejectedComments = Me.GetSORCountRejectedComments(RequestLine.Id)

        Dim appStatus As DataTable = Me.GetSORequestLineApprovalStatus(RequestLine.Id)

        ' Only the first row of the approval status table is read, so that lookup must return at
        ' least one row for every line Id.
        RequestLine.CurrentStatusId = Convert.ToInt32(appStatus.Rows(0)("ApprovalStatusId"))
        RequestLine.BoxesPending = Convert.ToInt32(appStatus.Rows(0)("BoxesPending"))
        RequestLine.BoxesPendingCentral = Convert.ToInt32(appStatus.Rows(0)("BoxesPendingCentral"))
        ' Line boxes are the last related lookup, made after the status fields are filled; the
        ' finished line is then returned to the caller.
        RequestLine.SORLineBox = Me.GetSORLineBox(RequestLine.Id)

        Return RequestLine
    End Function

End Class

' Builds a field-by-field change log for a standing order request by reading the saved request
' header and its lines from the database and comparing them with the edited StandingOrderRequest
' passed in. Header fields (request type, due day, shipping day, customer) are checked first. Then
' each stored line is matched by Id to an incoming line, and its text, numeric, date and vendor
' fields are compared. Every difference becomes a ModificationReportItem with readable old and new
' values, and the whole list is stamped with the request Id and modifying user before it is
' returned. The incoming request object is changed along the way: null line strings become empty
' and a changed customer is reloaded.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports System.Data
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Hardgoods.DataAccess.SQL

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "Standing Order Request"
    ''' <summary>
    ''' Returns one ModificationReportItem per detected change, so an empty list means nothing
    ''' differed. The stored header is read through Rows(0), so the request must already exist in
    ''' the database. SORequest.Customer, SORequest.Lines and each line's UPCBox are read without
    ''' null checks, so they must be populated.
    ''' </summary>
    Protected Function GetSORequestModificationReportItems(SORequest As StandingOrderRequest) As List(Of BusinessEntities.ModificationReportItem)
        Dim oItems As New List(Of BusinessEntities.ModificationReportItem)
        ' Used only when the customer changes, to reload the customer record for the incoming
        ' request.
        Dim oDBManagerCustomers As New DBManagerCustomers(ConnString)
        ' Both tables hold the values as saved before this edit, so they supply the old side of
        ' every comparison below.
        Dim oDT As DataTable = GetSORequestById(SORequest.Id)
        Dim oDT_Lines As DataTable = GetSORequestLinesByRequestId(SORequest.Id)
        Dim productNewIntegrationCodeEC As String
        ' Both labels start empty, so a request type outside 0, 1 and 2 is reported as an empty
        ' string.
        Dim originalRequestTypeName As String = ""
        Dim updatedRequestTypeName As String = ""
        ' Both sides are compared as strings so that the database value and the property match
        ' whatever their underlying types are. For example, a stored 0 and an incoming 1 yield old
        ' "New" and new "Adjustment".
        If oDT.Rows(0)("RequestTypeId").ToString <> SORequest.RequestTypeId.ToString Then
            ' Codes 0, 1 and 2 map to New, Adjustment and Cancel, and the same mapping is repeated
            ' below for the incoming value.
            If oDT.Rows(0)("RequestTypeId").ToString = "0" Then
                originalRequestTypeName = "New"
            ElseIf oDT.Rows(0)("RequestTypeId").ToString = "1" Then
                originalRequestTypeName = "Adjustment"
            ElseIf oDT.Rows(0)("RequestTypeId").ToString = "2" Then
                originalRequestTypeName = "Cancel"
            End If
            If SORequest.RequestTypeId.ToString = "0" Then
                updatedRequestTypeName = "New"
            ElseIf SORequest.RequestTypeId.ToString = "1" Then
                updatedRequestTypeName = "Adjustment"
            ElseIf SORequest.RequestTypeId.ToString = "2" Then
                updatedRequestTypeName = "Cancel"
            End If
            ' Header items carry no Product or LineId, unlike the line items built in the loop
            ' below.
            Dim oItem As New BusinessEntities.ModificationReportItem
            oItem.FieldName = "Request Type"
            oItem.OldValue = originalRequestTypeName
            oItem.NewValue = updatedRequestTypeName
            oItems.Add(oItem)
        End If


        ' When no due day is supplied, the field is treated as unchanged, so clearing it never
        ' produces an item.
        If SORequest.DueDay.HasValue Then
            ' Day numbers 1 to 7 map to MO through SU. For example, a stored 2 and an incoming 5
            ' produce old "TU" and new "FR". A number outside that range leaves its label
            ' unassigned.
            If oDT.Rows(0)("DueDay") <> SORequest.DueDay Then
                Dim originalDay As String
                Dim updateDay As String

                If oDT.Rows(0)("DueDay").ToString = "1" Then
                    originalDay = "MO"
                ElseIf oDT.Rows(0)("DueDay").ToString = "2" Then
                    originalDay = "TU"
                ElseIf oDT.Rows(0)("DueDay").ToString = "3" Then
                    originalDay = "WE"
                ElseIf oDT.Rows(0)("DueDay").ToString = "4" Then
                    originalDay = "TH"
                ElseIf oDT.Rows(0)("DueDay").ToString = "5" Then
                    originalDay = "FR"
                ElseIf oDT.Rows(0)("DueDay").ToString = "6" Then
                    originalDay = "SA"
                ElseIf oDT.Rows(0)("DueDay").ToString = "7" Then
                    originalDay = "SU"
                End If
                If SORequest.DueDay.ToString = "1" Then
                    updateDay = "MO"
                ElseIf SORequest.DueDay.ToString = "2" Then
                    updateDay = "TU"
                ElseIf SORequest.DueDay.ToString = "3" Then
                    updateDay = "WE"
                ElseIf SORequest.DueDay.ToString = "4" Then
                    updateDay = "TH"
                ElseIf SORequest.DueDay.ToString = "5" Then
                    updateDay = "FR"
                ElseIf SORequest.DueDay.ToString = "6" Then
                    updateDay = "SA"
                ElseIf SORequest.DueDay.ToString = "7" Then
                    updateDay = "SU"
                End If
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.FieldName = "Due Day"
                oItem.OldValue = originalDay
                oItem.NewValue = updateDay
                oItems.Add(oItem)
            End If
        End If
        ' Follows the same rules as the due day: the check is skipped when no shipping day is
        ' supplied, and 1 to 7 become MO through SU.
        If SORequest.ShippingDay.HasValue Then
            If oDT.Rows(0)("ShippingDay") <> SORequest.ShippingDay Then
                Dim originalDay As String
                Dim updateDay As String

                If oDT.Rows(0)("ShippingDay").ToString = "1" Then
                    originalDay = "MO"
                ElseIf oDT.Rows(0)("ShippingDay").ToString = "2" Then
                    originalDay = "TU"
                ElseIf oDT.Rows(0)("ShippingDay").ToString = "3" Then
                    originalDay = "WE"
                ElseIf oDT.Rows(0)("ShippingDay").ToString = "4" Then
                    originalDay = "TH"
                ElseIf oDT.Rows(0)("ShippingDay").ToString = "5" Then
                    originalDay = "FR"
                ElseIf oDT.Rows(0)("ShippingDay").ToString = "6" Then
                    originalDay = "SA"
                ElseIf oDT.Rows(0)("ShippingDay").ToString = "7" Then
                    originalDay = "SU"
                End If
                If SORequest.ShippingDay.ToString = "1" Then
                    updateDay = "MO"
                ElseIf SORequest.ShippingDay.ToString = "2" Then
                    updateDay = "TU"
                ElseIf SORequest.ShippingDay.ToString = "3" Then
                    updateDay = "WE"
                ElseIf SORequest.ShippingDay.ToString = "4" Then
                    updateDay = "TH"
                ElseIf SORequest.ShippingDay.ToString = "5" Then
                    updateDay = "FR"
                ElseIf SORequest.ShippingDay.ToString = "6" Then
                    updateDay = "SA"
                ElseIf SORequest.ShippingDay.ToString = "7" Then
                    updateDay = "SU"
                End If
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.FieldName = "Shipping Day"
                oItem.OldValue = originalDay
                oItem.NewValue = updateDay
                oItems.Add(oItem)
            End If
        End If

        ' Customers are compared by Id only, so the report shows the old and new customer Ids
        ' rather than names.
        If oDT.Rows(0)("CustomerId") <> SORequest.Customer.Id.ToString Then
            Dim originalName As String = oDT.Rows(0)("CustomerId").ToString
            Dim updateName As String = SORequest.Customer.Id.ToString
            Dim oItem As New BusinessEntities.ModificationReportItem
            oItem.FieldName = "Customer"
            oItem.OldValue = originalName
            oItem.NewValue = updateName
            ' The item is added before the Customer property is replaced below. The reported new
            ' value is therefore the Id the caller supplied, and the caller's request ends up
            ' holding the reloaded customer.
            oItems.Add(oItem)

            'rewrite Customer object for all properties logging
            SORequest.Customer = oDBManagerCustomers.GetThinCustomer(SORequest.Customer.Id)

        End If

        ' The loop runs over stored lines, so only lines present both in the database and in
        ' SORequest.Lines are compared. Lines added to or removed from the request produce no
        ' items here.
        For Each oRowModified As DataRow In oDT_Lines.Rows
            'get line record that we are processing
            Dim oLineProcessing As StandingOrderRequestLine = (From item As StandingOrderRequestLine In SORequest.Lines Where item.Id = oRowModified("Id")).FirstOrDefault
            ' The match uses the stored row's Id. If several incoming lines share that Id,
            ' FirstOrDefault takes the first.
            If oLineProcessing Is Nothing Then

                Continue For
            End If

            'select correct product integration code
            If Not IsDBNull(oRowModified("RecipeId")) AndAlso Not oRowModified("RecipeId") Is Nothing Then
                ' Every item for this line is tagged with the integration code looked up from the
                ' stored row's RecipeId, or with an empty string when the row has no recipe.
                productNewIntegrationCodeEC = GetSORLineIntegrationCode(CInt(oRowModified("RecipeId")))
            Else
                productNewIntegrationCodeEC = ""
            End If

            ' Text fields are compared after trimming, lowercasing and removing spaces, so edits
            ' to case or spacing alone are ignored: "Red Rose" against "redrose" yields no item.
            ' The values written into the item keep their original case.
            If oRowModified("Name").ToString.Trim.ToLower.Replace(" ", "") <> oLineProcessing.ProductName.Trim.ToLower.Replace(" ", "") Then

                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "Name"
                oItem.OldValue = oRowModified("Name").Trim
                oItem.NewValue = oLineProcessing.ProductName.Trim
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)

            End If
            ' BoxCode uses the same normalized comparison. The incoming BoxCode is trimmed
            ' directly, so it must not be Nothing.
            If oRowModified("BoxCode").ToString.Trim.ToLower.Replace(" ", "") <> oLineProcessing.BoxCode.Trim.ToLower.Replace(" ", "") Then
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "BoxCode"
                oItem.OldValue = oRowModified("BoxCode").Trim
                oItem.NewValue = oLineProcessing.BoxCode.Trim
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)
            End If
            ' DBNull is overwritten with an empty string in the loaded row itself so that the
            ' later Trim calls act on a string. The table is not saved back here.
            If IsDBNull(oRowModified("Slot")) Then
                oRowModified("Slot") = ""
            End If
            ' A Nothing slot on the incoming line is replaced with String.Empty on the caller's
            ' object, so the normalization and the "-" placeholder below can run on it.
            If oLineProcessing.Slot Is Nothing Then
                oLineProcessing.Slot = String.Empty
            End If
            If oRowModified("Slot").ToString.Trim.ToLower.Replace(" ", "") <> oLineProcessing.Slot.ToLower.Replace(" ", "") Then
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "Slot/SKU"
                ' Empty values are shown as "-", so a slot cleared from "A12" to blank is reported
                ' as old "A12" and new "-".
                oItem.OldValue = If(oRowModified("Slot").Trim = String.Empty, "-", oRowModified("Slot").Trim)
                oItem.NewValue = If(oLineProcessing.Slot.Trim = String.Empty, "-", oLineProcessing.Slot.Trim)
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)
            End If
            If IsDBNull(oRowModified("UPCName")) Then
                oRowModified("UPCName") = ""
            End If
            ' UPCName, UPC, PullDate and RetailPrice come from the line's UPCBox, whose string
            ' members are used without null checks. Only the database side has its DBNull replaced
            ' first.
            If oRowModified("UPCName").ToLower.Replace(" ", "") <> oLineProcessing.UPCBox.Name.Trim.ToLower.Replace(" ", "") Then
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "UPCName"
                oItem.OldValue = If(oRowModified("UPCName").Trim = String.Empty, "-", oRowModified("UPCName").Trim)
                oItem.NewValue = If(oLineProcessing.UPCBox.Name.Trim = String.Empty, "-", oLineProcessing.UPCBox.Name.Trim)
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)
            End If
            If IsDBNull(oRowModified("UPC")) Then
                oRowModified("UPC") = ""
            End If
            ' UPC numbers use the same normalized text comparison, so "0123 4567" and "01234567"
            ' count as equal.
            If oRowModified("UPC").ToString.Trim.ToLower.Replace(" ", "") <> oLineProcessing.UPCBox.Number.Trim.ToLower.Replace(" ", "") Then
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "UPC"
                oItem.OldValue = If(oRowModified("UPC").Trim = String.Empty, "-", oRowModified("UPC").Trim)
                oItem.NewValue = If(oLineProcessing.UPCBox.Number.Trim = String.Empty, "-", oLineProcessing.UPCBox.Number.Trim)
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)
            End If
            If IsDBNull(oRowModified("PullDate")) Then
                oRowModified("PullDate") = ""
            End If
            ' PullDate is compared as text on both sides, not parsed as a date.
            If oRowModified("PullDate").ToString.Trim.ToLower.Replace(" ", "") <> oLineProcessing.UPCBox.PullDate.Trim.ToLower.Replace(" ", "") Then
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "PullDate"
                oItem.OldValue = If(oRowModified("PullDate").Trim = String.Empty, "-", oRowModified("PullDate").Trim)
                oItem.NewValue = If(oLineProcessing.UPCBox.PullDate.Trim = String.Empty, "-", oLineProcessing.UPCBox.PullDate.Trim)
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)
            End If
            If IsDBNull(oRowModified("RetailPrice")) Then
                oRowModified("RetailPrice") = ""
            End If
            ' RetailPrice is also compared as text, so "5.00" against "5" is reported as a change
            ' even though the amounts are equal.
            If oRowModified("RetailPrice").ToString.Trim.ToLower.Replace(" ", "") <> oLineProcessing.UPCBox.RetailPrice.Trim.ToLower.Replace(" ", "") Then
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "RetailPrice"
                oItem.OldValue = If(oRowModified("RetailPrice").Trim = String.Empty, "-", oRowModified("RetailPrice").Trim)
                oItem.NewValue = If(oLineProcessing.UPCBox.RetailPrice.Trim = String.Empty, "-", oLineProcessing.UPCBox.RetailPrice.Trim)
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)
            End If
            ' Boxes and Pack are compared by value with no normalization, and their old and new
            ' values are written with ToString.
            If oRowModified("Boxes") <> oLineProcessing.Boxes Then
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "Boxes"
                oItem.OldValue = oRowModified("Boxes").ToString
                oItem.NewValue = oLineProcessing.Boxes.ToString
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)
            End If
            If oRowModified("Pack") <> oLineProcessing.Pack Then
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "Pack"
                oItem.OldValue = oRowModified("Pack").ToString
                oItem.NewValue = oLineProcessing.Pack.ToString
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)
            End If
            ' Prices are rounded to three decimals before comparing, so 1.2344 and 1.2341 both
            ' become 1.234 and produce no item. The item itself shows the unrounded values.
            If Math.Round(oRowModified("Price"), 3) <> Math.Round(oLineProcessing.Price, 3) Then
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "Price"
                oItem.OldValue = oRowModified("Price").ToString
                oItem.NewValue = oLineProcessing.Price.ToString
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)
            End If

            ' The comment fields below all follow one pattern. DBNull in the row and Nothing on
            ' the line both become empty strings, then the normalized text is compared and empty
            ' values are shown as "-".
            If IsDBNull(oRowModified("FarmComments")) Then
                oRowModified("FarmComments") = ""
            End If

            If oLineProcessing.FarmComments Is Nothing Then
                oLineProcessing.FarmComments = String.Empty
            End If

            If oRowModified("FarmComments").ToString.Trim.ToLower.Replace(" ", "") <> oLineProcessing.FarmComments.Trim.ToLower.Replace(" ", "") Then
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "FarmComments"
                oItem.OldValue = If(oRowModified("FarmComments").Trim = String.Empty, "-", oRowModified("FarmComments").Trim)
                oItem.NewValue = If(oLineProcessing.FarmComments.Trim = String.Empty, "-", oLineProcessing.FarmComments.Trim)
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)
            End If

            If IsDBNull(oRowModified("Comments")) Then
                oRowModified("Comments") = ""
            End If

            If oLineProcessing.LineComment Is Nothing Then
                oLineProcessing.LineComment = String.Empty
            End If

            ' The stored Comments column is compared with the line's LineComment property, under
            ' the field name "Comments".
            If oRowModified("Comments").ToString.Trim.ToLower.Replace(" ", "") <> oLineProcessing.LineComment.Trim.ToLower.Replace(" ", "") Then
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "Comments"
                oItem.OldValue = If(oRowModified("Comments").Trim = String.Empty, "-", oRowModified("Comments").Trim)
                oItem.NewValue = If(oLineProcessing.LineComment.Trim = String.Empty, "-", oLineProcessing.LineComment.Trim)
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)
            End If

            ' CommentsUC and, after it, CommentsVC repeat the same null-to-empty, normalize and
            ' "-" pattern as FarmComments.
            If IsDBNull(oRowModified("CommentsUC")) Then
                oRowModified("CommentsUC") = ""
            End If

            If oLineProcessing.CommentsUC Is Nothing Then
                oLineProcessing.CommentsUC = String.Empty
            End If

            If oRowModified("CommentsUC").ToString.Trim.ToLower.Replace(" ", "") <> oLineProcessing.CommentsUC.Trim.ToLower.Replace(" ", "") Then
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "CommentsUC"
                oItem.OldValue = If(oRowModified("CommentsUC").Trim = String.Empty, "-", oRowModified("CommentsUC").Trim)
                oItem.NewValue = If(oLineProcessing.CommentsUC.Trim = String.Empty, "-", oLineProcessing.CommentsUC.Trim)
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)
            End If

            If IsDBNull(oRowModified("CommentsVC")) Then
                oRowModified("CommentsVC") = ""
            End If

            If oLineProcessing.CommentsVC Is Nothing Then
                oLineProcessing.CommentsVC = String.Empty
            End If

            If oRowModified("CommentsVC").ToString.Trim.ToLower.Replace(" ", "") <> oLineProcessing.CommentsVC.Trim.ToLower.Replace(" ", "") Then
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "CommentsVC"
                oItem.OldValue = If(oRowModified("CommentsVC").Trim = String.Empty, "-", oRowModified("CommentsVC").Trim)
                oItem.NewValue = If(oLineProcessing.CommentsVC.Trim = String.Empty, "-", oLineProcessing.CommentsVC.Trim)
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)
            End If

            ' Dates are compared as short-date strings, so two values on the same day with
            ' different times count as equal. A missing date on either side becomes an empty
            ' string.
            Dim originalDesiredStartDate As String
            Dim updatedDesiredStartDate As String
            originalDesiredStartDate = If(IsDBNull(oRowModified("DesiredStartDate")), "", FormatDateTime(oRowModified("DesiredStartDate"), DateFormat.ShortDate))
            updatedDesiredStartDate = If(oLineProcessing.DesiredStartDate Is Nothing, "", FormatDateTime(oLineProcessing.DesiredStartDate.Value, DateFormat.ShortDate))
            If originalDesiredStartDate <> updatedDesiredStartDate Then
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "DesiredStartDate"
                ' An empty formatted date is shown as "-", so setting a start date where none
                ' existed reports old "-" and the new short date.
                oItem.OldValue = If(originalDesiredStartDate = String.Empty, "-", originalDesiredStartDate.ToString)
                oItem.NewValue = If(updatedDesiredStartDate = String.Empty, "-", updatedDesiredStartDate.ToString)
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)
            End If


            'vendor comparison
            Dim modifiedIsTP As Boolean = If(oLineProcessing.DefaultVendorId Is Nothing, False, True)
            ' Third-party status depends on whether a default vendor is set. Nothing on the
            ' incoming line, or an empty ToString on the stored row (which includes DBNull), means
            ' no vendor.
            Dim originalIsTP As Boolean = If(oRowModified("DefaultVendorId").ToString = "", False, True)

            ' A vendor manager is created for each line and used only for the vendor code lookups
            ' below.
            Dim DBMVendor As New DBManagerVendors(connectionString)


            'changed from TP to IQ or IQ to TP
            If modifiedIsTP <> originalIsTP Then
                ' Reports the flags as "True"/"False" strings. For example, a line gaining a
                ' vendor gives old "False" and new "True", and the vendor block below may also add
                ' a "Vendor" item for the same line.
                Dim oItem As New BusinessEntities.ModificationReportItem
                oItem.Product = productNewIntegrationCodeEC
                oItem.FieldName = "IsThirdParty"
                oItem.OldValue = originalIsTP.ToString
                oItem.NewValue = modifiedIsTP.ToString
                oItem.LineId = oLineProcessing.Id
                oItems.Add(oItem)

            End If


            ' Differing vendor Ids are reported only when they resolve to different vendor codes,
            ' so two Ids with the same code produce no Vendor item.
            If oLineProcessing.DefaultVendorId.ToString <> oRowModified("DefaultVendorId").ToString Then
                ' GetVendorCode is called two or three times per side, because both parts of the
                ' non-short-circuit Or run before the value is fetched again. A DBNull or Nothing
                ' result becomes an empty string, which is later shown as "-".
                Dim originalVendorName As String = If(IsDBNull(DBMVendor.GetVendorCode(oRowModified("DefaultVendorId").ToString)) Or DBMVendor.GetVendorCode(oRowModified("DefaultVendorId").ToString) Is Nothing, "", DBMVendor.GetVendorCode(oRowModified("DefaultVendorId").ToString))
                Dim updateVendorName As String = If(IsDBNull(DBMVendor.GetVendorCode(oLineProcessing.DefaultVendorId.ToString)) Or DBMVendor.GetVendorCode(oLineProcessing.DefaultVendorId.ToString) Is Nothing, "", DBMVendor.GetVendorCode(oLineProcessing.DefaultVendorId.ToString))
                If originalVendorName <> updateVendorName Then

                    Dim oItem As New BusinessEntities.ModificationReportItem
                    oItem.Product = productNewIntegrationCodeEC
                    oItem.FieldName = "Vendor"
                    oItem.OldValue = If(originalVendorName = String.Empty, "-", originalVendorName)
                    oItem.NewValue = If(updateVendorName = String.Empty, "-", updateVendorName)
                    oItem.LineId = oLineProcessing.Id

                    oItems.Add(oItem)

                End If
            End If

        Next

        ' Every item, header or line, receives the request's Id and the request's ModifiedBy as
        ' its creator.
        For Each oItem As BusinessEntities.ModificationReportItem In oItems
            oItem.Id = SORequest.Id
            oItem.CreatedBy = SORequest.ModifiedBy
        Next

        ' The list order follows the checks: header items first, then the items for each matched
        ' line in the order of the stored rows.
        Return oItems

    End Function

#End Region

End Class

' Builds a list of ModificationReportItem records for a sale order by reading the stored header
' and its lines back from the database and comparing them, field by field, with an edited
' SaleOrder object. Header fields are checked first, then each stored line is paired with its
' edited line, along with that line's vendor split and per-store rows. Each difference becomes one
' item carrying a field label, the old and new values as text and, for line-level changes, a
' product code, line id and sometimes a store id. Lookups go through this class and through
' customer and vendor managers opened on the same connection string. When the parent facility
' differs, SaveOrderlinesFacilityChanges is also called while the list is being built.
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports System.Data
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports currency = JalriNo.Enums.Currency


Partial Public Class DBManagerSales
    Inherits DBManagerCommon


#Region "Sync"

    ''' <summary>
    ''' Returns one ModificationReportItem per detected difference, in a fixed order: header fields
    ''' first, then each matched line's fields, vendors and stores. The list is empty when nothing
    ''' differs. CompanyType only affects which facility lookup is used. Some values are normalised
    ''' in place before comparing: DBNull cells in the fetched tables, and SKU and JulianDate on the
    ''' edited lines, are replaced with empty strings or zero.
    ''' </summary>
    Protected Function GetFixedOrderModificationReportItems(ByVal SaleOrder As SaleOrder, ByVal CompanyType As Integer) As List(Of ModificationReportItem)


        ' Accumulates every difference found; the loop at the end stamps each item with the order
        ' id and creator.
        Dim modificationReportItems As New List(Of ModificationReportItem)

        Dim dtOrder As DataTable
        Dim dtLines As DataTable
        Dim modificationReport As ModificationReportItem
        Dim dtStores As DataTable
        Dim drStore As DataRow
        Dim saleOrderLinesVendors As List(Of SaleOrderLineVendor)
        Dim code As String
        Dim counter, counterStore As Integer
        ' Customer-side manager used only for facility lookups, sharing this manager's connection
        ' string.
        Dim dbManagerC As DBManagerCustomers = New DBManagerCustomers(Me.ConnString)

        ' Both tables describe the order as currently stored and are the "old" side of every
        ' comparison; SaleOrder supplies the "new" side.
        dtOrder = Me.GetSaleOrderById(SaleOrder.Id)
        dtLines = Me.GetSaleOrderLinesByOrderId(SaleOrder.Id)

        ' Every header check reads Rows(0), so GetSaleOrderById must return at least one row; an
        ' empty table makes this indexing throw. Carrier ids are compared directly and reported as
        ' raw ids, not carrier names.
        If dtOrder.Rows(0)("CarrierId") <> SaleOrder.Carrier.Id Then


            modificationReport = New ModificationReportItem()

            modificationReport.FieldName = "Carrier"
            modificationReport.OldValue = dtOrder.Rows(0)("CarrierId").ToString()
            modificationReport.NewValue = SaleOrder.Carrier.Id.ToString()

            modificationReportItems.Add(modificationReport)
        End If


        ' Sale types are compared as text, so the stored cell and the property only need to print
        ' the same digits.
        If dtOrder.Rows(0)("SaleTypeId").ToString() <> SaleOrder.SaleTypeId.ToString() Then


            modificationReport = New ModificationReportItem()

            modificationReport.FieldName = "Order Type"
            modificationReport.OldValue = dtOrder.Rows(0)("SaleTypeId").ToString()
            modificationReport.NewValue = SaleOrder.SaleTypeId.ToString()

            modificationReportItems.Add(modificationReport)
        End If

        ' A DBNull cell prints as an empty string, so a missing stored prebook type is overwritten
        ' with "0" in the fetched row. This keeps it from being reported against an order whose
        ' type is 0.
        If (String.IsNullOrEmpty(dtOrder.Rows(0)("PrebookType").ToString())) Then
            dtOrder.Rows(0)("PrebookType") = "0"
        End If

        ' Mirrors the stored-side guard so that an empty value on the edited order is also treated
        ' as 0 before the two are compared.
        If (String.IsNullOrEmpty(SaleOrder.PrebookType.ToString())) Then
            SaleOrder.PrebookType = CInt("0")
        End If

        If dtOrder.Rows(0)("PrebookType").ToString() <> SaleOrder.PrebookType.ToString() Then
            modificationReport = New ModificationReportItem()

            modificationReport.FieldName = "Sale Order Type"
            ' The report shows enum member names rather than numbers; Enum.GetName returns Nothing
            ' for a value that has no member in PrebookType.
            modificationReport.OldValue = [Enum].GetName(GetType(PrebookType), dtOrder.Rows(0)("PrebookType"))
            modificationReport.NewValue = [Enum].GetName(GetType(PrebookType), SaleOrder.PrebookType)

            modificationReportItems.Add(modificationReport)
        End If

        ' Both dates are cut down to month/day/year text, so values on the same day with different
        ' times compare equal. A due date change is only recorded for Prebook orders, although the
        ' comparison runs for every program.
        If Date.Parse(dtOrder.Rows(0)("DueDate")).ToString("MM/dd/yyyy") <> SaleOrder.DueDate.ToString("MM/dd/yyyy") Then
            If SaleOrder.SalesProgram = SalesProgram.Prebook Then
                modificationReport = New ModificationReportItem()


                modificationReport.FieldName = "Due Date"
                modificationReport.OldValue = dtOrder.Rows(0)("DueDate").ToString()
                modificationReport.NewValue = SaleOrder.DueDate.ToString()

                modificationReportItems.Add(modificationReport)
            End If
        End If

        ' A stored order with no delivery date is skipped, so setting a delivery date for the
        ' first time produces no item.
        If Not dtOrder.Rows(0)("DeliveryDate") Is DBNull.Value Then
            If Date.Parse(dtOrder.Rows(0)("DeliveryDate")).ToString("MM/dd/yyyy") <> SaleOrder.DeliveryDate.ToString("MM/dd/yyyy") Then
                If SaleOrder.SalesProgram = SalesProgram.Prebook Then
                    modificationReport = New ModificationReportItem()


                    modificationReport.FieldName = "Delivery Date"
                    modificationReport.OldValue = dtOrder.Rows(0)("DeliveryDate").ToString()
                    modificationReport.NewValue = SaleOrder.DeliveryDate.ToString()

                    modificationReportItems.Add(modificationReport)
                End If
            End If
        End If

        ' Both sides must have a fulfillment date; adding or clearing one is not reported. The old
        ' value uses the fixed M/dd/yyyy pattern while the new value uses the culture's short date
        ' format.
        If Not dtOrder.Rows(0)("FulfillmentDate") Is DBNull.Value AndAlso SaleOrder.FulFillmentDate.HasValue Then
            If Date.Parse(dtOrder.Rows(0)("FulfillmentDate")).ToString("M/dd/yyyy") <> SaleOrder.FulFillmentDate.Value.ToString("M/dd/yyyy") Then
                modificationReport = New ModificationReportItem()


                modificationReport.FieldName = "Fullfillment date"
                modificationReport.OldValue = Date.Parse(dtOrder.Rows(0)("FulfillmentDate")).ToString("M/dd/yyyy")
                modificationReport.NewValue = SaleOrder.FulFillmentDate.Value.ToShortDateString()

                modificationReportItems.Add(modificationReport)
            End If
        End If

        ' A DBNull PO number becomes "" so that an empty PO on the edited order matches it and
        ' produces no item.
        If IsDBNull(dtOrder.Rows(0)("PONumber")) Then
            dtOrder.Rows(0)("PONumber") = ""
        End If
        If dtOrder.Rows(0)("PONumber") <> SaleOrder.PONumber Then


            modificationReport = New ModificationReportItem()
            ' The label depends on the edited order's program: "P.O #" for Prebook and OpenMarket,
            ' "Reference" for StandingOrder. For any other program, FieldName keeps whatever
            ' default ModificationReportItem gives it.
            If SaleOrder.SalesProgram = SalesProgram.Prebook OrElse SaleOrder.SalesProgram = SalesProgram.OpenMarket Then
                modificationReport.FieldName = "P.O #"
            ElseIf SaleOrder.SalesProgram = SalesProgram.StandingOrder Then
                modificationReport.FieldName = "Reference"
            End If

            modificationReport.OldValue = dtOrder.Rows(0)("PONumber")
            modificationReport.NewValue = SaleOrder.PONumber
            modificationReportItems.Add(modificationReport)
        End If

        ' Same DBNull-to-empty treatment as the PO number, so an empty cut-off time on both sides
        ' is not a change.
        If IsDBNull(dtOrder.Rows(0)("CutoffTime")) Then
            dtOrder.Rows(0)("CutoffTime") = ""
        End If
        If dtOrder.Rows(0)("CutoffTime") <> SaleOrder.CutoffTime Then


            modificationReport = New ModificationReportItem()
            modificationReport.FieldName = "Cut off Time"
            modificationReport.OldValue = dtOrder.Rows(0)("CutoffTime")
            modificationReport.NewValue = SaleOrder.CutoffTime
            modificationReportItems.Add(modificationReport)
        End If

        If dtOrder.Rows(0)("Released") <> SaleOrder.Released Then
            modificationReport = New ModificationReportItem()
            modificationReport.FieldName = "Released"
            ' When Released is a Boolean, CInt turns True into -1, and Math.Abs makes it "1";
            ' False stays "0". So a change from False to True is shown as "0" to "1".
            modificationReport.OldValue = Math.Abs(CInt(dtOrder.Rows(0)("Released"))).ToString()
            modificationReport.NewValue = Math.Abs(CInt(SaleOrder.Released)).ToString()

            modificationReportItems.Add(modificationReport)
        End If

        If dtOrder.Rows(0)("IsRealOrder") <> SaleOrder.IsRealOrder Then
            modificationReport = New ModificationReportItem()
            modificationReport.FieldName = "IsRealOrder"
            modificationReport.OldValue = dtOrder.Rows(0)("IsRealOrder").ToString()
            modificationReport.NewValue = SaleOrder.IsRealOrder.ToString()

            modificationReportItems.Add(modificationReport)
        End If

        ' The stored flag is numeric and is converted through Int16 to Boolean, so any non-zero
        ' value counts as True (for example 1 becomes True). This column has no DBNull guard, so a
        ' stored value must be present.
        If Convert.ToBoolean(Convert.ToInt16(dtOrder.Rows(0)("IsMaster"))) <> SaleOrder.IsMaster Then
            modificationReport = New ModificationReportItem()
            modificationReport.FieldName = "Master"
            If Convert.ToBoolean(Convert.ToInt16(dtOrder.Rows(0)("IsMaster"))) = True Then
                modificationReport.OldValue = "True"
            Else
                modificationReport.OldValue = "False"
            End If

            If SaleOrder.IsMaster = True Then
                modificationReport.NewValue = "True"
            Else
                modificationReport.NewValue = "False"
            End If

            modificationReportItems.Add(modificationReport)
        End If

        ' Unlike IsMaster, a DBNull auto-renewal flag skips the check entirely. Otherwise it uses
        ' the same number-to-Boolean conversion and the same "True"/"False" labels.
        If Not IsDBNull(dtOrder.Rows(0)("IsAutoRenewal")) AndAlso Convert.ToBoolean(Convert.ToInt16(dtOrder.Rows(0)("IsAutoRenewal"))) <> SaleOrder.IsAutoRenewal Then
            modificationReport = New ModificationReportItem()
            modificationReport.FieldName = "Auto Renewal"
            If Convert.ToBoolean(Convert.ToInt16(dtOrder.Rows(0)("IsAutoRenewal"))) = True Then
                modificationReport.OldValue = "True"
            Else
                modificationReport.OldValue = "False"
            End If

            If SaleOrder.IsAutoRenewal = True Then
                modificationReport.NewValue = "True"
            Else
                modificationReport.NewValue = "False"
            End If

            modificationReportItems.Add(modificationReport)
        End If

        ' Only compared when both sides have a weekday. Codes 1 to 7 map to two-letter labels from
        ' MO to SU; any other code leaves the label Nothing. The same mapping is applied
        ' separately to the old and new values.
        If Not IsDBNull(dtOrder.Rows(0)("WeekDay")) AndAlso SaleOrder.WeekDay.HasValue Then
            If dtOrder.Rows(0)("WeekDay") <> SaleOrder.WeekDay Then


                Dim weekday1 As String
                ' Stored code as text: for example a cell holding 3 gives "WE".
                If dtOrder.Rows(0)("WeekDay").ToString() = "1" Then
                    weekday1 = "MO"
                ElseIf dtOrder.Rows(0)("WeekDay").ToString() = "2" Then
                    weekday1 = "TU"
                ElseIf dtOrder.Rows(0)("WeekDay").ToString() = "3" Then
                    weekday1 = "WE"
                ElseIf dtOrder.Rows(0)("WeekDay").ToString() = "4" Then
                    weekday1 = "TH"
                ElseIf dtOrder.Rows(0)("WeekDay").ToString() = "5" Then
                    weekday1 = "FR"
                ElseIf dtOrder.Rows(0)("WeekDay").ToString() = "6" Then
                    weekday1 = "SA"
                ElseIf dtOrder.Rows(0)("WeekDay").ToString() = "7" Then
                    weekday1 = "SU"
                End If

                Dim weekday2 As String
                ' Edited value mapped with the same 1 to 7 table, so a change from 3 to 5 is
                ' reported as "WE" to "FR".
                If SaleOrder.WeekDay.ToString() = "1" Then
                    weekday2 = "MO"
                ElseIf SaleOrder.WeekDay.ToString() = "2" Then
                    weekday2 = "TU"
                ElseIf SaleOrder.WeekDay.ToString() = "3" Then
                    weekday2 = "WE"
                ElseIf SaleOrder.WeekDay.ToString() = "4" Then
                    weekday2 = "TH"
                ElseIf SaleOrder.WeekDay.ToString() = "5" Then
                    weekday2 = "FR"
                ElseIf SaleOrder.WeekDay.ToString() = "6" Then
                    weekday2 = "SA"
                ElseIf SaleOrder.WeekDay.ToString() = "7" Then
                    weekday2 = "SU"
                End If

                modificationReport = New ModificationReportItem()
                modificationReport.FieldName = "Due Day"
                modificationReport.OldValue = weekday1
                modificationReport.NewValue = weekday2

                modificationReportItems.Add(modificationReport)
            End If
        End If


        ' Shipping day uses the same guard and the same 1 to 7 to MO..SU mapping as the due day
        ' above.
        If Not IsDBNull(dtOrder.Rows(0)("ShippingDay")) AndAlso SaleOrder.ShippingDay.HasValue Then
            If dtOrder.Rows(0)("ShippingDay") <> SaleOrder.ShippingDay Then
                Dim weekday1 As String
                If dtOrder.Rows(0)("ShippingDay").ToString() = "1" Then
                    weekday1 = "MO"
                ElseIf dtOrder.Rows(0)("ShippingDay").ToString() = "2" Then
                    weekday1 = "TU"
                ElseIf dtOrder.Rows(0)("ShippingDay").ToString() = "3" Then
                    weekday1 = "WE"
                ElseIf dtOrder.Rows(0)("ShippingDay").ToString() = "4" Then
                    weekday1 = "TH"
                ElseIf dtOrder.Rows(0)("ShippingDay").ToString() = "5" Then
                    weekday1 = "FR"
                ElseIf dtOrder.Rows(0)("ShippingDay").ToString() = "6" Then
                    weekday1 = "SA"
                ElseIf dtOrder.Rows(0)("ShippingDay").ToString() = "7" Then
                    weekday1 = "SU"
                End If


                Dim weekday2 As String
                ' Mapping for the edited shipping day; codes outside 1 to 7 leave weekday2
                ' Nothing.
                If SaleOrder.ShippingDay.ToString() = "1" Then
                    weekday2 = "MO"
                ElseIf SaleOrder.ShippingDay.ToString() = "2" Then
                    weekday2 = "TU"
                ElseIf SaleOrder.ShippingDay.ToString() = "3" Then
                    weekday2 = "WE"
                ElseIf SaleOrder.ShippingDay.ToString() = "4" Then
                    weekday2 = "TH"
                ElseIf SaleOrder.ShippingDay.ToString() = "5" Then
                    weekday2 = "FR"
                ElseIf SaleOrder.ShippingDay.ToString() = "6" Then
                    weekday2 = "SA"
                ElseIf SaleOrder.ShippingDay.ToString() = "7" Then
                    weekday2 = "SU"
                End If

                modificationReport = New ModificationReportItem()
                modificationReport.FieldName = "Shipping Day"
                modificationReport.OldValue = weekday1
                modificationReport.NewValue = weekday2

                modificationReportItems.Add(modificationReport)
            End If
        End If

        ' Recurrence codes map as 0 to "Weekly" and 1 to "Byweekly"; any other code leaves the
        ' label Nothing. Both sides must be present for the check to run.
        If Not IsDBNull(dtOrder.Rows(0)("Ocurrency")) AndAlso SaleOrder.Ocurrency.HasValue Then
            If dtOrder.Rows(0)("Ocurrency") <> SaleOrder.Ocurrency Then

                Dim occurrency1 As String
                If dtOrder.Rows(0)("Ocurrency").ToString() = "0" Then
                    occurrency1 = "Weekly"
                ElseIf dtOrder.Rows(0)("Ocurrency").ToString() = "1" Then
                    occurrency1 = "Byweekly"
                End If

                Dim occurrency2 As String
                If SaleOrder.Ocurrency.ToString() = "0" Then
                    occurrency2 = "Weekly"
                ElseIf SaleOrder.Ocurrency.ToString() = "1" Then
                    occurrency2 = "Byweekly"
                End If

                modificationReport = New ModificationReportItem()
                modificationReport.FieldName = "Recurrence"
                modificationReport.OldValue = occurrency1
                modificationReport.NewValue = occurrency2

                modificationReportItems.Add(modificationReport)
            End If
        End If

        ' Start dates are compared as month/day/year text, so time-of-day differences are ignored;
        ' both sides must be present.
        If Not IsDBNull(dtOrder.Rows(0)("StartDate")) AndAlso SaleOrder.StartDate.HasValue Then
            If Date.Parse(dtOrder.Rows(0)("StartDate")).ToString("MM/dd/yyyy") <> Date.Parse(SaleOrder.StartDate.Value).ToString("MM/dd/yyyy") Then
                modificationReport = New ModificationReportItem()
                modificationReport.FieldName = "Start Date"
                modificationReport.OldValue = Date.Parse(dtOrder.Rows(0)("StartDate")).ToString("MM/dd/yyyy")
                modificationReport.NewValue = Date.Parse(SaleOrder.StartDate.Value).ToString("MM/dd/yyyy")

                modificationReportItems.Add(modificationReport)
            End If
        End If

        ' The EndDate column is reported under the label "Renewal Date", compared the same way as
        ' the start date.
        If Not IsDBNull(dtOrder.Rows(0)("EndDate")) AndAlso SaleOrder.EndDate.HasValue Then
            If Date.Parse(dtOrder.Rows(0)("EndDate")).ToString("MM/dd/yyyy") <> Date.Parse(SaleOrder.EndDate.Value).ToString("MM/dd/yyyy") Then
                modificationReport = New ModificationReportItem()
                modificationReport.FieldName = "Renewal Date"
                modificationReport.OldValue = Date.Parse(dtOrder.Rows(0)("EndDate")).ToString("MM/dd/yyyy")
                modificationReport.NewValue = Date.Parse(SaleOrder.EndDate.Value).ToString("MM/dd/yyyy")

                modificationReportItems.Add(modificationReport)
            End If
        End If


        ' The facility check needs both a stored FacilityId and a Facility object on the edited
        ' order, and a stored id that is non-empty and differs from the edited one as text.
        If Not IsDBNull(dtOrder.Rows(0)("FacilityId")) AndAlso Not SaleOrder.Facility Is Nothing Then
            If dtOrder.Rows(0)("FacilityId").ToString() <> "" AndAlso dtOrder.Rows(0)("FacilityId").ToString() <> SaleOrder.Facility.Id.ToString() Then
                Dim oldFacility As String = ""
                Dim newFacility As String = ""
                Dim facilityOld As New Facility()
                Dim facilityNew As New Facility()

                Dim facParentOld As New Facility
                Dim facParentNew As New Facility

                If dtOrder.Rows(0)("FacilityId").ToString() <> "" OrElse Not IsDBNull(dtOrder.Rows(0)("FacilityId")) Then
                    ' The open-market lookup is used only when the stored order's SalesProgram
                    ' cell reads "2" and CompanyType is 2; otherwise the facility is looked up
                    ' with GetFacilityById.
                    If dtOrder.Rows(0)("SalesProgram").ToString() = "2" AndAlso CompanyType = 2 Then
                        facilityOld = dbManagerC.GetFacilityOpenMarketById(dtOrder.Rows(0)("FacilityId"))
                    Else
                        facilityOld = dbManagerC.GetFacilityById(dtOrder.Rows(0)("FacilityId"))
                    End If
                Else
                    facilityOld = dbManagerC.GetFacilityById(dtOrder.Rows(0)("FacilityId"))
                End If

                If SaleOrder.Facility.Id.ToString() <> "" OrElse Not IsDBNull(SaleOrder.Facility.Id) Then
                    ' The new facility uses the same rule, but tests the edited order's
                    ' SalesProgram, converted with ToString, against "2".
                    If SaleOrder.SalesProgram.ToString() = "2" AndAlso CompanyType = 2 Then
                        facilityNew = dbManagerC.GetFacilityOpenMarketById(SaleOrder.Facility.Id)
                    Else
                        facilityNew = dbManagerC.GetFacilityById(SaleOrder.Facility.Id)
                    End If
                Else
                    facilityNew = dbManagerC.GetFacilityById(SaleOrder.Facility.Id)
                End If

                ' A lookup that returns Nothing leaves the location text empty and the parent as a
                ' blank Facility, so the parent comparison below then runs against a blank object.
                If facilityOld IsNot Nothing Then
                    oldFacility = facilityOld.Code + " - " + facilityOld.Name
                    facParentOld = dbManagerC.GetFacilityById(facilityOld.ParentId)
                End If

                If facilityNew IsNot Nothing Then
                    newFacility = facilityNew.Code + " - " + facilityNew.Name
                    facParentNew = dbManagerC.GetFacilityById(facilityNew.ParentId)
                End If

                ' A "Facility" item is added only when the parent facilities differ. Its old and
                ' new values show the parents' code and name. In that case
                ' SaveOrderlinesFacilityChanges also receives the order id and both parent codes.
                If facParentOld.Id <> facParentNew.Id Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.FieldName = "Facility"
                    modificationReport.OldValue = facParentOld.Code + " - " + facParentOld.Name
                    modificationReport.NewValue = facParentNew.Code + " - " + facParentNew.Name

                    modificationReportItems.Add(modificationReport)


                    SaveOrderlinesFacilityChanges(SaleOrder.Id, facParentOld.Code, facParentNew.Code)
                End If

                ' A "Location" item is always added once the facility ids differ. It shows the
                ' child facility as code and name, even when the parent is the same.
                modificationReport = New ModificationReportItem()
                modificationReport.FieldName = "Location"
                modificationReport.OldValue = oldFacility
                modificationReport.NewValue = newFacility

                modificationReportItems.Add(modificationReport)
            End If
        End If

        ' Customers are reported as raw ids.
        If dtOrder.Rows(0)("CustomerId") <> SaleOrder.Customer.Id Then


            modificationReport = New ModificationReportItem()
            modificationReport.FieldName = "Customer"
            modificationReport.OldValue = dtOrder.Rows(0)("CustomerId").ToString()
            modificationReport.NewValue = SaleOrder.Customer.Id.ToString()

            modificationReportItems.Add(modificationReport)
        End If

        ' The header's third-party flag is labelled "IsThirdPartyHeader", to keep it apart from
        ' the per-line "IsThirdParty" item.
        If dtOrder.Rows(0)("ThirdPartyService") <> SaleOrder.ThirdPartyService Then


            modificationReport = New ModificationReportItem()
            modificationReport.FieldName = "IsThirdPartyHeader"
            modificationReport.OldValue = dtOrder.Rows(0)("ThirdPartyService").ToString()
            modificationReport.NewValue = SaleOrder.ThirdPartyService.ToString()

            modificationReportItems.Add(modificationReport)
        End If

        counter = 0

        ' Each stored line is matched to the edited line whose ArraivalLineId equals its LineId.
        ' Stored lines with no match are skipped, and edited lines with no stored row are never
        ' visited, so added or removed lines produce no items here.
        For Each drline As DataRow In dtLines.Rows
            Dim line = (From item In SaleOrder.Lines Where item.ArraivalLineId = CInt(drline("LineId")) Select item).FirstOrDefault()

            If line IsNot Nothing Then
                If Not IsDBNull(drline("RecipeId")) Then
                    ' Builds the product code attached to each line item from the category code
                    ' and the recipe id, zero-padded to five digits: recipe 42 becomes "00042". A
                    ' line without a recipe gets an empty code.
                    code = GetProductCategoryCode(CInt(drline("ProductId"))) + "-" + Format(drline("RecipeId"), "#00000")

                Else
                    code = ""
                End If
                ' The UPC label gives the new values for UPCName, UPC, PullDate and RetailPrice;
                ' UPCBox is read from the line itself.
                Dim upcLabel As UPCLabel = Me.GetSaleOrderLineUPC(line, Nothing)

                ' Text fields are compared after trimming, lower-casing and removing spaces, so
                ' "Red Rose" and "redrose " are equal. The report still shows the trimmed original
                ' text.
                If drline("Name").ToString().Trim().ToLower().Replace(" ", "") <> line.ProductName.Trim().ToLower().Replace(" ", "") Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.Product = code
                    modificationReport.FieldName = "Name"
                    modificationReport.OldValue = drline("Name").Trim()
                    modificationReport.NewValue = line.ProductName.Trim()
                    modificationReport.LineId = line.Id
                    modificationReportItems.Add(modificationReport)
                End If


                ' Box codes use the same case- and space-insensitive comparison as Name.
                If drline("BoxCode").ToString().Trim().ToLower().Replace(" ", "") <> line.BoxCode.Trim().ToLower().Replace(" ", "") Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.Product = code
                    modificationReport.FieldName = "BoxCode"
                    modificationReport.OldValue = drline("BoxCode").Trim()
                    modificationReport.NewValue = line.BoxCode.Trim()
                    modificationReport.LineId = line.Id
                    modificationReportItems.Add(modificationReport)
                End If

                ' Both sides are normalised to empty strings first. The Slot/SKU comparison then
                ' only trims the stored side and keeps case, unlike the other text fields.
                If IsDBNull(drline("Slot")) Then
                    drline("Slot") = ""
                End If

                If line.SKU Is Nothing Then
                    line.SKU = String.Empty
                End If

                If drline("Slot").ToString.Trim <> line.SKU Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.Product = code
                    modificationReport.FieldName = "Slot/SKU"
                    modificationReport.OldValue = drline("Slot").Trim()
                    modificationReport.NewValue = line.SKU.Trim
                    modificationReport.LineId = line.Id
                    modificationReportItems.Add(modificationReport)
                End If

                ' A DBNull stored UPC name becomes "" before the case- and space-insensitive
                ' comparison with the label's name.
                If IsDBNull(drline("UPCName")) Then
                    drline("UPCName") = ""
                End If
                If drline("UPCName").ToLower().Replace(" ", "") <> upcLabel.Name.Trim().ToLower().Replace(" ", "") Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.Product = code
                    modificationReport.FieldName = "UPCName"
                    modificationReport.OldValue = drline("UPCName").Trim()
                    modificationReport.NewValue = upcLabel.Name.Trim()
                    modificationReport.LineId = line.Id
                    modificationReportItems.Add(modificationReport)
                End If

                ' UPC numbers are compared as text after the same normalisation, so spacing
                ' differences such as "0 1234" against "01234" are ignored.
                If IsDBNull(drline("UPC")) Then
                    drline("UPC") = ""
                End If

                If drline("UPC").ToString.Trim().ToLower().Replace(" ", "") <> upcLabel.Number.Trim.ToLower().Replace(" ", "") Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.Product = code
                    modificationReport.FieldName = "UPC"
                    modificationReport.OldValue = drline("UPC").Trim()
                    modificationReport.NewValue = upcLabel.Number.Trim()
                    modificationReport.LineId = line.Id
                    modificationReportItems.Add(modificationReport)
                End If

                ' The new box UPC comes from line.UPCBox.Number.
                If IsDBNull(drline("UPCBox")) Then
                    drline("UPCBox") = ""
                End If
                If drline("UPCBox").ToString.Trim.ToLower().Replace(" ", "") <> line.UPCBox.Number.Trim.ToLower().Replace(" ", "") Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.Product = code

                    modificationReport.FieldName = "UPCBox"
                    modificationReport.OldValue = drline("UPCBox").Trim()
                    modificationReport.NewValue = line.UPCBox.Number.Trim()
                    modificationReport.LineId = line.Id
                    modificationReportItems.Add(modificationReport)
                End If

                ' Pull dates are compared as normalised text, not parsed as dates.
                If IsDBNull(drline("PullDate")) Then
                    drline("PullDate") = ""
                End If
                If drline("PullDate").ToString().Trim().ToLower().Replace(" ", "") <> upcLabel.PullDate.Trim().ToLower().Replace(" ", "") Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.Product = code
                    modificationReport.FieldName = "PullDate"
                    modificationReport.OldValue = drline("PullDate").Trim()
                    modificationReport.NewValue = upcLabel.PullDate.Trim()
                    modificationReport.LineId = line.Id
                    modificationReportItems.Add(modificationReport)
                End If

                ' A missing value on either side becomes "", so empty and missing Julian dates
                ' compare equal.
                If IsDBNull(drline("JulianDate")) Then
                    drline("JulianDate") = ""
                End If
                If IsNothing(line.JulianDate) Then
                    line.JulianDate = ""
                End If
                If drline("JulianDate").ToString().Trim().ToLower().Replace(" ", "") <> line.JulianDate.Trim().ToLower().Replace(" ", "") Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.Product = code
                    modificationReport.FieldName = "JulianDate"
                    modificationReport.OldValue = drline("JulianDate").Trim()
                    modificationReport.NewValue = line.JulianDate.Trim()
                    modificationReport.LineId = line.Id
                    modificationReportItems.Add(modificationReport)
                End If

                ' Retail prices are compared as normalised text from the UPC label, not as
                ' numbers.
                If IsDBNull(drline("RetailPrice")) Then
                    drline("RetailPrice") = ""
                End If
                If drline("RetailPrice").ToString().Trim.ToLower().Replace(" ", "") <> upcLabel.RetailPrice.Trim.ToLower().Replace(" ", "") Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.Product = code
                    modificationReport.FieldName = "RetailPrice"
                    modificationReport.OldValue = drline("RetailPrice").Trim()
                    modificationReport.NewValue = upcLabel.RetailPrice.Trim()
                    modificationReport.LineId = line.Id
                    modificationReportItems.Add(modificationReport)
                End If

                ' Boxes, Pack and PackUnit are compared directly with no DBNull guard, so the
                ' stored cells must hold values.
                If drline("Boxes") <> line.Boxes Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.Product = code
                    modificationReport.FieldName = "Boxes"
                    modificationReport.OldValue = drline("Boxes").ToString()
                    modificationReport.NewValue = line.Boxes.ToString()
                    modificationReport.LineId = line.Id
                    modificationReportItems.Add(modificationReport)
                End If

                If drline("Pack") <> line.Pack Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.Product = code
                    modificationReport.FieldName = "Pack"
                    modificationReport.OldValue = drline("Pack").ToString()
                    modificationReport.NewValue = line.Pack.ToString()
                    modificationReport.LineId = line.Id
                    modificationReportItems.Add(modificationReport)
                End If

                If drline("PackUnit") <> line.PackUnit Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.Product = code
                    modificationReport.FieldName = "PackUnit"
                    modificationReport.OldValue = drline("PackUnit").ToString()
                    modificationReport.NewValue = line.PackUnit.ToString()
                    modificationReport.LineId = line.Id
                    modificationReportItems.Add(modificationReport)
                End If

                ' Prices are rounded to three decimals before comparing; 2.4999 and 2.5 both round
                ' to 2.500 and produce no item. The report shows the unrounded values.
                If Math.Round(drline("Price"), 3) <> Math.Round(line.Price, 3) Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.Product = code
                    modificationReport.FieldName = "Price"
                    modificationReport.OldValue = drline("Price").ToString()
                    modificationReport.NewValue = line.Price.ToString()
                    modificationReport.LineId = line.Id
                    modificationReportItems.Add(modificationReport)
                End If

                ' Customer prices missing on either side are treated as 0, so a stored DBNull
                ' against an unset price is not a change. Otherwise they are compared at three
                ' decimals, like Price.
                Dim customerPrice As Decimal? = line.CustomerPrice

                If IsDBNull(drline("CustomerUnitPrice")) Then
                    drline("CustomerUnitPrice") = 0
                End If

                If Not customerPrice.HasValue Then
                    customerPrice = 0
                End If

                If Not Math.Round(drline("CustomerUnitPrice"), 3) = Math.Round(customerPrice.Value, 3) Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.Product = code
                    modificationReport.FieldName = "CustomerPrice"
                    modificationReport.OldValue = drline("CustomerUnitPrice").ToString()
                    modificationReport.NewValue = customerPrice.Value.ToString()
                    modificationReport.LineId = line.Id
                    modificationReportItems.Add(modificationReport)
                End If

                ' Comments are only checked when the edited line has some; a Nothing value on the
                ' edited line is never reported as a change.
                If line.Comments IsNot Nothing Then
                    If drline("Comments").ToString().Trim().ToLower().Replace(" ", "") <> line.Comments.Trim().ToLower().Replace(" ", "") Then
                        modificationReport = New ModificationReportItem()
                        modificationReport.Product = code
                        modificationReport.FieldName = "Comments"
                        modificationReport.OldValue = drline("Comments").ToString().Trim()
                        modificationReport.NewValue = line.Comments.Trim()
                        modificationReport.LineId = line.Id
                        modificationReportItems.Add(modificationReport)
                    End If
                End If

                ' The CustomerComments field is reported under the label "Farm Comments", with the
                ' same null rule and normalisation as Comments.
                If line.CustomerComments IsNot Nothing Then
                    If drline("CustomerComments").ToString().Trim().ToLower().Replace(" ", "") <> line.CustomerComments.Trim().ToLower().Replace(" ", "") Then
                        modificationReport = New ModificationReportItem()
                        modificationReport.Product = code
                        modificationReport.FieldName = "Farm Comments"
                        modificationReport.OldValue = drline("CustomerComments").ToString().Trim()
                        modificationReport.NewValue = line.CustomerComments.Trim()
                        modificationReport.LineId = line.Id
                        modificationReportItems.Add(modificationReport)
                    End If
                End If

                ' The flags record whether a default vendor is present: exist0 for the edited
                ' line, exist1 for the stored row. The 0/1 values become False/True, so the item
                ' reads "False" to "True" when a vendor is newly assigned.
                Dim exist0, exist1 As Boolean
                exist0 = If(line.DefaultVendorId Is Nothing, 0, 1)
                exist1 = If(drline("DefaultVendorId").ToString() = "", 0, 1)

                Dim dbManagerV As New DBManagerVendors(connectionString)

                If exist0 <> exist1 Then
                    modificationReport = New ModificationReportItem()
                    modificationReport.Product = code
                    modificationReport.FieldName = "IsThirdParty"
                    modificationReport.OldValue = exist1.ToString()
                    modificationReport.NewValue = exist0.ToString()
                    modificationReport.LineId = line.Id
                    modificationReportItems.Add(modificationReport)
                End If

                ' Vendor ids are compared as text. The item is only added when the looked-up
                ' vendor codes also differ, so two ids that give the same code produce nothing. An
                ' empty code is shown as "-".
                If line.DefaultVendorId.ToString <> drline("DefaultVendorId").ToString Then

                    Dim oldVendorCode As String
                    Dim newVendorCode As String

                    ' GetVendorCode can be called up to three times per side; a DBNull or Nothing
                    ' result becomes "".
                    oldVendorCode = If(Not IsDBNull(dbManagerV.GetVendorCode(drline("DefaultVendorId").ToString())) AndAlso Not dbManagerV.GetVendorCode(drline("DefaultVendorId").ToString()) Is Nothing, dbManagerV.GetVendorCode(drline("DefaultVendorId").ToString()), "")
                    newVendorCode = If(Not IsDBNull(dbManagerV.GetVendorCode(line.DefaultVendorId.ToString())) AndAlso Not dbManagerV.GetVendorCode(line.DefaultVendorId.ToString()) Is Nothing, dbManagerV.GetVendorCode(line.DefaultVendorId.ToString()), "")


                    If oldVendorCode <> newVendorCode Then

                        modificationReport = New ModificationReportItem()
                        modificationReport.Product = code
                        modificationReport.FieldName = "Vendor"
                        modificationReport.OldValue = If(oldVendorCode = String.Empty, "-", oldVendorCode)
                        modificationReport.NewValue = If(newVendorCode = String.Empty, "-", newVendorCode)
                        modificationReport.LineId = line.Id
                        modificationReportItems.Add(modificationReport)

                    End If
                End If


                ' Stored vendor splits for this line are looked up by LineId and matched to the
                ' edited splits by VendorCode.
                saleOrderLinesVendors = Me.GetSaleOrderLineVendors(CInt(drline("LineId")))

                If line.OrderLineVendors IsNot Nothing Then
                    For Each vendor1 In line.OrderLineVendors
                        ' A matched vendor with different boxes gives a "Grower" item, for example
                        ' "ABC: 5" to "ABC: 7". A vendor missing from the stored list gives
                        ' "GrowerAddition". Stored vendors absent from the edited list are not
                        ' reported.
                        Dim vendor As SaleOrderLineVendor = saleOrderLinesVendors.Find(Function(vendor2) vendor2.VendorCode = vendor1.VendorCode)
                        If vendor IsNot Nothing Then
                            If vendor1.Boxes <> vendor.Boxes Then
                                modificationReport = New ModificationReportItem()
                                modificationReport.Product = code
                                modificationReport.FieldName = "Grower"
                                modificationReport.OldValue = vendor.VendorCode + ": " + vendor.Boxes.ToString()
                                modificationReport.NewValue = vendor1.VendorCode + ": " + vendor1.Boxes.ToString()
                                modificationReport.LineId = line.Id
                                modificationReportItems.Add(modificationReport)
                            End If
                        Else


                            modificationReport = New ModificationReportItem()
                            modificationReport.Product = code
                            modificationReport.FieldName = "GrowerAddition"
                            modificationReport.OldValue = "-"
                            modificationReport.NewValue = vendor1.VendorCode + ": " + vendor1.Boxes.ToString()
                            modificationReport.LineId = line.Id
                            modificationReportItems.Add(modificationReport)
                        End If
                    Next
                End If

                ' Stored store rows are paired with line.SaleOrderLineStores by position, not by
                ' StoreId. Both lists must therefore be in the same order. Stored rows beyond the
                ' edited list's end are not compared.
                dtStores = GetSaleOrderLineStores_2(CInt(drline("LineId")))
                counterStore = 0
                If dtStores.Rows.Count > 0 Then
                    For Each drStore In dtStores.Rows
                        If counterStore >= line.SaleOrderLineStores.Count Then Exit For

                        ' A null stored box count becomes 0 before comparing. Store items take
                        ' their LineId and StoreId from the edited store entry at the same
                        ' position.
                        If drStore.IsNull("Boxes") Then
                            drStore("Boxes") = 0
                        End If

                        If drStore("Boxes") <> line.SaleOrderLineStores(counterStore).Boxes Then
                            modificationReport = New ModificationReportItem()
                            modificationReport.Product = code
                            modificationReport.FieldName = "Boxes"
                            modificationReport.OldValue = drStore("Boxes").ToString()
                            modificationReport.NewValue = line.SaleOrderLineStores(counterStore).Boxes.ToString()
                            modificationReport.LineId = line.SaleOrderLineStores(counterStore).LineId
                            modificationReport.StoreId = line.SaleOrderLineStores(counterStore).StoreId
                            modificationReportItems.Add(modificationReport)
                        End If

                        ' A null stored store price becomes 0 and is then compared at three
                        ' decimals, as line prices are.
                        If drStore.IsNull("Price") Then
                            drStore("Price") = 0
                        End If

                        If Math.Round(drStore("Price"), 3) <> Math.Round(line.SaleOrderLineStores(counterStore).Price, 3) Then
                            modificationReport = New ModificationReportItem()
                            modificationReport.Product = code
                            modificationReport.FieldName = "Price"
                            modificationReport.OldValue = drStore("Price").ToString()
                            modificationReport.NewValue = line.SaleOrderLineStores(counterStore).Price.ToString()
                            modificationReport.LineId = line.SaleOrderLineStores(counterStore).LineId
                            modificationReport.StoreId = line.SaleOrderLineStores(counterStore).StoreId
                            modificationReportItems.Add(modificationReport)
                        End If

                        counterStore += 1
                    Next
                End If
                counter += 1
            End If
        Next

        ' Every item is stamped with the order id and creator, so Id on each item identifies the
        ' order, not the item.
        For Each mi As ModificationReportItem In modificationReportItems
            mi.Id = SaleOrder.Id
            mi.CreatedBy = SaleOrder.CreatedBy
        Next

        Return modificationReportItems
    End Function

#End Region

End Class

' Builds the HTML printout for one production work order and returns it as a single string. The
' header comes from the passed work-order row, the linked sales order line, production task names
' and the recipe's specifications. The method then opens its own connection and checks whether the
' recipe is a plain recipe or a combo. A plain recipe gets one UPC, flowers and hardgoods block. A
' combo gets one such block per component in a two-column grid, and the flowers and hardgoods of
' all components are added up in two hashtables, which become summary tables after the connection
' is closed. Everything is appended to strHTMLReportWO in display order, and the single reader
' variable dr is closed before each new query on the shared command.
Imports JalriNo.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.SupplyChain.DataAccess
Imports System.Net

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon

    ''' <summary>
    ''' Reads these columns of drWorkOrder: WorkOrderId, Employee, PaymentTypeId, Customer,
    ''' PONumber, OrderId, Payment, Boxes, Pack, Name, BoxCode, TaskId, Length, Comments,
    ''' AdditionalTasks, UPC, PullDate, RetailPrice, UPCName, RecipeId and LineId. Only Length,
    ''' Comments, AdditionalTasks and UPCName are checked for DBNull; the other columns are cast
    ''' directly.
    ''' </summary>
    Public Function PrintDefaultWorkOrder(ByVal CompanyId As Integer, ByVal drWorkOrder As DataRow) As String
        Dim sql As String
        ' The connection is opened only inside the Try further down and is always closed in its
        ' Finally, so everything before that point must go through the other data managers.
        Dim cn As New SqlClient.SqlConnection(DataSourceClean)
        ' Starts as Nothing so the Finally block can tell whether a reader was ever opened.
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim cm As New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter
        Dim objDataManagerProducts As New DataManagerProducts(DataSourceClean)
        Dim objDataManagerSales As New DataManagerSales(DataSourceClean)
        Dim objDataManagerJalreRia As New DataManagerJalreRia(DataSourceClean)
        Dim dtTasks As DataTable
        Dim drTasks As DataRow
        Dim strHTMLReportWO As String
        Dim intSpecifications As Integer
        Dim strEmployee As String
        Dim intRecipeId As Integer
        Dim strCustomer As String
        Dim strPONumber As String
        ' Printing time in local time, month/day/year with a 24-hour clock, shown in the Date cell
        ' of the header.
        Dim strPrintingDate As String = Format(DateTime.Now(), "MM/dd/yyyy HH:mm")
        Dim strPayment As String
        Dim enumPaymentType As DataManagerProduction.PaymentTypes
        Dim lstSpecifications As New List(Of String)
        Dim intLineId As Integer
        Dim strVendorCode As String
        Dim intSeq As Integer
        Dim strSlot As String
        Dim strLineComments As String
        Dim dblPack As Single
        Dim intBoxes As Integer
        Dim strUPC As String
        Dim strPullDate As String
        Dim strRetailPrice As String
        Dim strUPCName As String
        Dim enumTask As DataManagerProduction.TaskTypes
        Dim strLength As String
        ' Slot 0 holds the main task and slots 1 to 5 hold extra tasks. "-" marks an unused slot,
        ' so empty task cells still print a dash.
        Dim arrTasks() As String = {"-", "-", "-", "-", "-", "-"}
        Dim intExtraTask As Integer
        Dim strExtraTasks As String
        Dim intFlowerRecipeId As Integer
        Dim intHardgoodRecipeId As Integer
        Dim intWorkOrderId As Integer
        Dim intOrderId As Integer
        Dim strComments As String = ""
        Dim strDescription As String
        ' Used only in the combo branch. The key is the full flower description, and the value
        ' accumulates stems across all components for the Flowers Summary.
        Dim dicFlowers As New Hashtable
        ' Same role as dicFlowers for hardgoods. The key is "Type Name", and the value accumulates
        ' quantity for the Hardgoods Summary.
        Dim dicHardgoods As New Hashtable
        Dim objFlower As DataManagerProduction.FlowersInformation
        Dim objHardgoods As DataManagerProduction.HardgoodsInformation
        Dim entry As DictionaryEntry
        Dim strUPCCode As String
        Dim intStems As Integer
        Dim strFlowerCode As String
        Dim strVarietyCode As String
        Dim strColorCode As String
        Dim strColorCodeAux As String
        Dim intTypeId As Integer
        Dim intColorId As Integer
        Dim intGradeId As Integer
        Dim intVarietyId As Integer
        Dim strVendorCodeDr As String = ""
        Dim strHardgoodCode As String
        Dim intHardgoodQty As Integer
        Dim blnIsCombo As Boolean
        Dim drWorkOrderLine As DataRow
        Dim strCode As String
        Dim arrUPCCode() As String
        Dim arrPullDate() As String
        Dim arrRetailPrice() As String
        Dim arrUPCName() As String
        Dim intIndex As Integer
        Dim intCount As Integer

        intWorkOrderId = CInt(drWorkOrder("WorkOrderId"))
        strEmployee = CStr(drWorkOrder("Employee")).Trim
        enumPaymentType = CType(drWorkOrder("PaymentTypeId"), DataManagerProduction.PaymentTypes)
        strCustomer = CStr(drWorkOrder("Customer")).Trim
        strPONumber = CStr(drWorkOrder("PONumber")).Trim
        intOrderId = CInt(drWorkOrder("OrderId"))
        ' Hourly pay is shown as a rate. Any other payment type shows the total for the job: Boxes
        ' × Pack × Payment. For example, 10 boxes, a pack of 12 and a payment of 0.05 give
        ' "$6.00".
        If enumPaymentType = DataManagerProduction.PaymentTypes.Hourly Then
            strPayment = "$" + Format(drWorkOrder("Payment"), "#0.00") + "/hr"
        Else
            strPayment = "$" + Format(drWorkOrder("Boxes") * drWorkOrder("Pack") * drWorkOrder("Payment"), "#0.00")
        End If
        ' strCode holds the product name for the header here. It is reused later, in the combo
        ' branch, as the hardgood summary key.
        strCode = CStr(drWorkOrder("Name")).Trim
        ' The box code is rendered in the header before strVendorCodeDr is reused for hardgood
        ' vendor codes, so the later overwrite does not change the printed box.
        strVendorCodeDr = CStr(drWorkOrder("BoxCode")).Trim
        dblPack = CSng(drWorkOrder("Pack"))
        intBoxes = CInt(drWorkOrder("Boxes"))
        enumTask = CType(drWorkOrder("TaskId"), DataManagerProduction.TaskTypes)
        ' These three columns may be null; a null becomes an empty string so the HTML cells stay
        ' blank.
        If drWorkOrder("Length") IsNot DBNull.Value Then
            strLength = CStr(drWorkOrder("Length")).Trim
        Else
            strLength = ""
        End If
        If drWorkOrder("Comments") IsNot DBNull.Value Then
            strComments = CStr(drWorkOrder("Comments")).Trim
        Else
            strComments = ""
        End If
        If drWorkOrder("AdditionalTasks") IsNot DBNull.Value Then
            strExtraTasks = CStr(drWorkOrder("AdditionalTasks")).Trim
        Else
            strExtraTasks = ""
        End If
        ' Counts how many extra-task slots are filled. It also serves as the next slot index,
        ' because slot 0 is reserved for the main task.
        intExtraTask = 0
        ' Only these four task types get a label. Any other TaskId leaves slot 0 as "-".
        If enumTask = DataManagerProduction.TaskTypes.ChopAndDrop Then
            arrTasks(0) = "Chop And Drop"
        ElseIf enumTask = DataManagerProduction.TaskTypes.HouseMade Then
            arrTasks(0) = "House Made"
        ElseIf enumTask = DataManagerProduction.TaskTypes.Repack Then
            arrTasks(0) = "Repack"
        ElseIf enumTask = DataManagerProduction.TaskTypes.Other Then
            arrTasks(0) = "Other"
        End If
        ' AdditionalTasks is searched for ",id," for each known task. The stored text therefore
        ' needs commas on both ends, and an id only matches whole: ",3,37," matches tasks 3 and 37
        ' but not 7. Slots are filled in the row order of GetProductionTasks, not in the order of
        ' the string, and at most five extras are kept.
        If strExtraTasks <> "" Then
            dtTasks = GetProductionTasks(CompanyId)
            For Each drTasks In dtTasks.Rows
                If intExtraTask < 5 And strExtraTasks.IndexOf("," + CStr(drTasks("TaskId")) + ",") >= 0 Then
                    intExtraTask += 1
                    arrTasks(intExtraTask) = CStr(drTasks("Name")).Trim
                End If
            Next
        End If
        ' For a combo, these three fields hold one entry per component separated by "¦", and "-"
        ' means no values. For a plain recipe they are printed as they stand.
        strUPCCode = CStr(drWorkOrder("UPC")).Trim
        strPullDate = CStr(drWorkOrder("PullDate")).Trim
        strRetailPrice = CStr(drWorkOrder("RetailPrice")).Trim
        ' Any failure reading UPCName, whether a null value or a missing column, falls back to an
        ' empty string.
        Try
            strUPCName = CStr(drWorkOrder("UPCName")).Trim
        Catch ex As Exception
            strUPCName = ""
        End Try
        ' RecipeId picks both the product image and the specifications. In the combo branch it is
        ' later reused for each component recipe.
        intRecipeId = CInt(drWorkOrder("RecipeId"))

        ' Fetches the sales order line behind the work order. Only its first row is used, so the
        ' lookup must return at least one row.
        dtTasks = objDataManagerSales.GetInformationOrderLine(CInt(drWorkOrder("LineId")))
        drWorkOrderLine = dtTasks.Rows(0)

        ' Vendor code, slot and line comments are optional on the order line; a null becomes an
        ' empty string.
        If drWorkOrderLine("VendorCode") IsNot DBNull.Value Then
            strVendorCode = CStr(drWorkOrderLine("VendorCode"))
        Else
            strVendorCode = ""
        End If
        If drWorkOrderLine("Slot") IsNot DBNull.Value Then
            strSlot = CStr(drWorkOrderLine("Slot"))
        Else
            strSlot = ""
        End If
        If drWorkOrderLine("LineComments") IsNot DBNull.Value Then
            strLineComments = CStr(drWorkOrderLine("LineComments"))
        Else
            strLineComments = ""
        End If

        ' The product image is named after the recipe id and placed absolutely to the right of the
        ' 590px header table.
        strHTMLReportWO = "<img src='../Images/Products/" + intRecipeId.ToString() + ".jpg' style='background-color:white;position:absolute;left:610px;width:147px;height:110px;border-style:ridge;border-width:2px'>"

        ' The header table has seven columns: two for work-order info, four for general info and
        ' one for tasks. Each following row fills all seven.
        strHTMLReportWO += "<table width='590px' cellspacing='1' style='font-size:8pt'>"
        strHTMLReportWO += "<tr align='center'>"
        strHTMLReportWO += "<td colspan='2' class='recipeHeader'>Work Order Info</td>"
        strHTMLReportWO += "<td colspan='4' class='recipeHeader'>General Info</td>"
        strHTMLReportWO += "<td class='recipeHeader'>Tasks</td>"
        strHTMLReportWO += "</tr>"

        strHTMLReportWO += "<tr>"
        strHTMLReportWO += "<td width='62' class='title'>Job ID#</td>"
        ' Job ID is zero-padded to ten digits, so 4521 prints as 0000004521.
        strHTMLReportWO += "<td width='150'>" & Format(intWorkOrderId, "#0000000000") & "</td>"
        strHTMLReportWO += "<td width='55' class='title'>Product</td>"
        strHTMLReportWO += "<td colspan='3' style='font-size:7pt'>" & WebUtility.HtmlEncode(strCode) & "</td>"
        ' The task column shows the slots in the order 0, 3, 4, 1, 2 over the five header rows.
        strHTMLReportWO += "<td>" & WebUtility.HtmlEncode(arrTasks(0)) & "</td>"
        strHTMLReportWO += "</tr>"

        strHTMLReportWO += "<tr>"
        strHTMLReportWO += "<td class='title'>Date</td>"
        strHTMLReportWO += "<td>" + strPrintingDate + "</td>"
        strHTMLReportWO += "<td class='title'>Order</td>"
        ' Order numbers are zero-padded to six digits, so 4521 prints as 004521.
        strHTMLReportWO += "<td colspan='3'>" & Format(intOrderId, "#000000") & "</td>"
        strHTMLReportWO += "<td>" & WebUtility.HtmlEncode(arrTasks(3)) & "</td>"
        strHTMLReportWO += "</tr>"

        strHTMLReportWO += "<tr>"
        strHTMLReportWO += "<td class='title'>Employee</td>"
        strHTMLReportWO += "<td>" & WebUtility.HtmlEncode(strEmployee) & "</td>"
        strHTMLReportWO += "<td class='title'>PO#</td>"
        strHTMLReportWO += "<td colspan='3'>" & WebUtility.HtmlEncode(strPONumber) & "</td>"
        strHTMLReportWO += "<td>" & WebUtility.HtmlEncode(arrTasks(4)) & "</td>"
        strHTMLReportWO += "</tr>"

        strHTMLReportWO += "<tr>"
        strHTMLReportWO += "<td class='title'>Customer</td>"
        strHTMLReportWO += "<td>" & WebUtility.HtmlEncode(strCustomer.Trim) & "</td>"
        strHTMLReportWO += "<td class='title'>Box</td>"
        strHTMLReportWO += "<td width='45'>" & WebUtility.HtmlEncode(strVendorCodeDr) & "</td>"
        strHTMLReportWO += "<td width='45' class='title'>Boxes</td>"
        strHTMLReportWO += "<td width='45'>" & intBoxes.ToString() & "</td>"
        strHTMLReportWO += "<td>" & WebUtility.HtmlEncode(arrTasks(1)) & "</td>"
        strHTMLReportWO += "</tr>"

        strHTMLReportWO += "<tr>"
        strHTMLReportWO += "<td class='title'>Payment</td>"
        strHTMLReportWO += "<td style='color:red'><b>" + strPayment + "</b></td>"
        strHTMLReportWO += "<td class='title'>Pack</td>"
        strHTMLReportWO += "<td>" & dblPack.ToString() & "</td>"
        strHTMLReportWO += "<td class='title'>Length</td>"
        strHTMLReportWO += "<td>" & WebUtility.HtmlEncode(strLength) & "</td>"
        strHTMLReportWO += "<td>" & WebUtility.HtmlEncode(arrTasks(2)) & "</td>"
        strHTMLReportWO += "</tr>"

        strHTMLReportWO += "<tr>"
        strHTMLReportWO += "<td class='title'>Item</td>"

        ' The item sequence prints as at least two digits, so 7 becomes 07. A null gives an empty
        ' cell so the row keeps seven columns.
        If drWorkOrderLine("ExternalSequenceNumber") IsNot DBNull.Value Then
            intSeq = CInt(drWorkOrderLine("ExternalSequenceNumber"))
            strHTMLReportWO += "<td>" & Format(intSeq, "#00") & "</td>"
        Else
            strHTMLReportWO += "<td></td>"
        End If

        strHTMLReportWO += "<td class='title'>Code</td>"
        strHTMLReportWO += "<td colspan='4' style='font-size:7pt'>" & WebUtility.HtmlEncode(strVendorCode) & "</td>"
        strHTMLReportWO += "</tr>"

        strHTMLReportWO += "<tr style='font-size:12px;font-weight:bold;'>"
        strHTMLReportWO += "<td class='title'>Slot</td>"
        strHTMLReportWO += "<td>" & WebUtility.HtmlEncode(strSlot.Trim) & "</td>"
        strHTMLReportWO += "<td class='title'></td>"
        strHTMLReportWO += "<td colspan='4' style='font-size:7pt'></td>"
        strHTMLReportWO += "</tr>"

        strHTMLReportWO += "<tr>"
        strHTMLReportWO += "<td colspan='7' class='recipeHeader'>Comments</td>"
        strHTMLReportWO += "</tr>"

        strHTMLReportWO += "<tr height='30px'>"
        ' Work-order comments and order-line comments share one cell, separated by a space.
        strHTMLReportWO += "<td colspan='7' valign='top'>" & WebUtility.HtmlEncode(strComments.Trim) & " " + WebUtility.HtmlEncode(strLineComments.Trim) & "</td>"
        strHTMLReportWO += "</tr>"

        lstSpecifications = objDataManagerProducts.GetSpecification(intRecipeId)
        strHTMLReportWO += "<tr>"
        strHTMLReportWO += "<td colspan='7' class='recipeHeader'>Specifications</td>"
        strHTMLReportWO += "</tr>"

        strHTMLReportWO += "<tr height='30px'>"
        strHTMLReportWO += "<td colspan='7' valign='top'>"

        ' Blank specifications are skipped, but numbering follows the list position. The entries
        ' "A", "", "B" therefore print as 01 and 03.
        For intSpecifications = 0 To lstSpecifications.Count - 1
            If lstSpecifications(intSpecifications).Trim().Length > 0 Then
                strHTMLReportWO += (intSpecifications + 1).ToString("00") + " - " + WebUtility.HtmlEncode(lstSpecifications(intSpecifications)) + "<br/>"
            End If
        Next
        strHTMLReportWO += "</td>"
        strHTMLReportWO += "</tr>"

        strHTMLReportWO += "</table>"
        strHTMLReportWO += "<br>"

        ' The Finally closes any open reader and the connection even if a query throws. The
        ' summaries below the Try use only in-memory data.
        Try
        cn.Open()
        cm.Connection = cn
        cm.CommandType = CommandType.Text

        ' The union returns the recipe row with IsCombo 0 and its flower and hardgood recipe ids,
        ' or the combo row with IsCombo 1 and -1 in those columns. Only the first row read decides
        ' the branch, and the code expects such a row to exist.
        sql = "SELECT 0 AS IsCombo, ProductId, RecipeId, Name,"
        sql += " FlowerRecipeId, HardgoodRecipeId"
        sql += " FROM qryRecipes"
        sql += " WHERE CompanyId = " + CompanyId.ToString
        sql += " AND RecipeId = " + intRecipeId.ToString
        sql += " UNION ALL "
        sql += "SELECT 1 AS IsCombo, ProductId, RecipeId, Name,"
        sql += " -1 AS FlowerRecipeId, -1 AS HardgoodRecipeId"
        sql += " FROM qryCombos"
        sql += " WHERE CompanyId = " + CompanyId.ToString
        sql += " AND RecipeId = " + intRecipeId.ToString

        cm.CommandText = sql

        dr = cm.ExecuteReader
        dr.Read()

        ' Plain-recipe branch: one component, rendered directly from the recipe's own flower and
        ' hardgood recipes.
        If dr("IsCombo") = 0 Then
            blnIsCombo = False
            intFlowerRecipeId = CInt(dr("FlowerRecipeId"))
            intHardgoodRecipeId = CInt(dr("HardgoodRecipeId"))

            strUPC = strUPCName
            ' A UPC name made only of "-" and "|" characters counts as empty. For example, "-|-"
            ' falls back to the recipe name; any other text is used as the heading.
            If strUPCName.Replace("-", "").Replace("|", "") = "" Then
                strDescription = CStr(dr("Name")).Trim
            Else
                strDescription = strUPCName
            End If
            ' The reader must be closed before the command runs its next query, because the
            ' connection holds only one open reader at a time by default.
            dr.Close()

            strHTMLReportWO += "<table width='310px' cellspacing='1'>"
            strHTMLReportWO += "<tr>"
            ' A plain recipe has a single component, so the heading is always numbered 1 and its
            ' units equal the work-order Pack.
            strHTMLReportWO += "<td class='recipeHeader'>" + "1." + "&nbsp;" + WebUtility.HtmlEncode(strDescription) + "&nbsp;&nbsp;Units=" + dblPack.ToString() + "</td>"
            strHTMLReportWO += "</tr>"
            strHTMLReportWO += "</table>"

            strHTMLReportWO += "<table width='50%' cellspacing='1'>"
            strHTMLReportWO += "<tr>"
            strHTMLReportWO += "<td colspan='6' class='header'>UPC Information</td>"
            strHTMLReportWO += "</tr>"

            strHTMLReportWO += "<tr>"
            strHTMLReportWO += "<td width='25' class='title'>No.</td>"
            strHTMLReportWO += "<td width='85' align='center'>" + WebUtility.HtmlEncode(strUPCCode) + "</td>"
            strHTMLReportWO += "<td width='30' class='title'>Date</td>"
            strHTMLReportWO += "<td width='85' align='center'>" + WebUtility.HtmlEncode(strPullDate) + "</td>"
            strHTMLReportWO += "<td width='35' class='title'>Price</td>"
            strHTMLReportWO += "<td align='center'>" + WebUtility.HtmlEncode(strRetailPrice) + "</td>"
            strHTMLReportWO += "</tr>"

            strHTMLReportWO += "</table>"

            ' Flower lines are listed by name.
            sql = "SELECT * FROM qryFlowerRecipes WHERE FlowerRecipeId = " + intFlowerRecipeId.ToString
            sql += " ORDER BY Name"

            cm.CommandText = sql

            dr = cm.ExecuteReader
            strHTMLReportWO += "<table width='50%' cellspacing='1'>"
            strHTMLReportWO += "<tr>"
            strHTMLReportWO += "<td colspan='2' class='header'>Flowers Recipe</td>"
            strHTMLReportWO += "</tr>"

            strHTMLReportWO += "<tr>"
            strHTMLReportWO += "<td class='title'>Description</td>"
            strHTMLReportWO += "<td width='50' class='title' align='center'>Stems</td>"
            strHTMLReportWO += "</tr>"

            Do While dr.Read()
                ' The four ids pass through ToString before CInt, and they are used to look up the
                ' flower and color codes.
                intTypeId = CInt(dr("TypeId").ToString())
                intColorId = CInt(dr("ColorId").ToString())
                intGradeId = CInt(dr("GradeId").ToString())
                intVarietyId = CInt(dr("VarietyId").ToString())

                ' The flower code and color code are concatenated and shown in parentheses after
                ' the description. When both are empty, the description appears alone.
                strFlowerCode = objDataManagerJalreRia.GetJalreRiaFlowersFlowerCode(intTypeId, intGradeId, intColorId, intVarietyId)
                strColorCode = objDataManagerJalreRia.GetJalreRiaFlowersColorCode(intTypeId, intGradeId, intColorId, intVarietyId)
                strColorCodeAux = strFlowerCode + strColorCode
                ' The description is built as Name, Grade, Color and Variety, dropping Grade or
                ' Variety when it is "-". For example, Rose / "-" / Red / Freedom gives "Rose Red
                ' Freedom".
                strDescription = CStr(dr("Name")).Trim

                If CStr(dr("Grade")).Trim() <> "-" Then
                    strDescription += " " + CStr(dr("Grade")).Trim
                End If

                strDescription += " " + CStr(dr("Color")).Trim

                If CStr(dr("Variety")).Trim() <> "-" Then
                    strDescription += " " + CStr(dr("Variety")).Trim
                End If

                strHTMLReportWO += "<tr>"
                If strColorCodeAux.Trim() <> "" Then
                    strHTMLReportWO += "<td>" + WebUtility.HtmlEncode(strDescription) + " (" + WebUtility.HtmlEncode(strColorCodeAux) + ") </td>"
                Else
                    strHTMLReportWO += "<td>" + WebUtility.HtmlEncode(strDescription) + "</td>"
                End If
                strHTMLReportWO += "<td align='center'>" + CStr(dr("Stems")) + "</td>"
                strHTMLReportWO += "</tr>"

            Loop
            dr.Close()

            strHTMLReportWO += "</table>"

            ' Hardgood lines come from joining recipe entries to items on both Type and
            ' HardgoodId. Each line prints as "Type Name", followed by the vendor code in
            ' parentheses when there is one.
            sql = "SELECT tblHardgoodRecipes.HardgoodRecipeId, tblHardgoodRecipes.Type, tblHardgoodRecipes.HardgoodId, tblHardgoodRecipes.Quantity,"
            sql += " qryHardgoodItems.Code, qryHardgoodItems.Name, qryHardgoodItems.VendorCode "
            sql += " FROM tblHardgoodRecipes INNER JOIN"
            sql += " qryHardgoodItems ON tblHardgoodRecipes.Type = qryHardgoodItems.Type AND"
            sql += " tblHardgoodRecipes.HardgoodId = qryHardgoodItems.HardgoodId"
            sql += " WHERE HardgoodRecipeId = " + intHardgoodRecipeId.ToString

            cm.CommandText = sql

            dr = cm.ExecuteReader

            strHTMLReportWO += "<table width='50%' cellspacing='1'>"
            strHTMLReportWO += "<tr>"
            strHTMLReportWO += "<td colspan='2' class='header'>Hardgoods Recipe</td>"
            strHTMLReportWO += "</tr>"

            strHTMLReportWO += "<tr>"
            strHTMLReportWO += "<td class='title'>Description</td>"
            strHTMLReportWO += "<td width='50' class='title' align='center'>Qty</td>"
            strHTMLReportWO += "</tr>"

            Do While dr.Read()
                strDescription = CStr(dr("Type")).Trim + " " + CStr(dr("Name")).Trim
                If dr("VendorCode") IsNot DBNull.Value Then
                    strVendorCodeDr = CStr(dr("VendorCode")).Trim
                Else
                    strVendorCodeDr = ""
                End If

                strHTMLReportWO += "<tr>"
                If strVendorCodeDr.Trim() <> "" Then
                    strHTMLReportWO += "<td>" + WebUtility.HtmlEncode(strDescription) + " (" + WebUtility.HtmlEncode(strVendorCodeDr) + ") </td>"
                Else
                    strHTMLReportWO += "<td>" + WebUtility.HtmlEncode(strDescription) + "</td>"
                End If
                strHTMLReportWO += "<td align='center'>" + CStr(dr("Quantity")) + "</td>"
                strHTMLReportWO += "</tr>"
            Loop
            dr.Close()

            strHTMLReportWO += "</table>"
            strHTMLReportWO += "<br>"
        Else
            ' Combo branch: each component recipe gets its own block, and the flowers and
            ' hardgoods of all components are added into the summary hashtables.
            Dim dtTable1 As New DataTable
            blnIsCombo = True
            ' Each "¦"-separated list is split once here. Its entries are matched to components by
            ' position in qryComboRecipes, and a "-" value leaves the array unset so the dash is
            ' printed for every component.
            If strUPCCode <> "-" Then
                arrUPCCode = strUPCCode.Split(CType("¦", Char))
            End If

            If strPullDate <> "-" Then
                arrPullDate = strPullDate.Split(CType("¦", Char))
            End If
            If strRetailPrice <> "-" Then
                arrRetailPrice = strRetailPrice.Split(CType("¦", Char))
            End If
            If strRetailPrice <> "-" Then
                arrRetailPrice = strRetailPrice.Split(CType("¦", Char))
            End If
            If strUPCName <> "-" Then
                arrUPCName = strUPCName.Split(CType("¦", Char))
            End If

            ' The union reader is closed before the data adapter uses the same connection.
            dr.Close()

            ' The components are loaded fully into a DataTable, so the connection is free for the
            ' per-component readers opened inside the loop.
            sql = "SELECT * FROM qryComboRecipes WHERE ComboId = " + intRecipeId.ToString

            da = New SqlClient.SqlDataAdapter(sql, cn)
            da.Fill(dtTable1)
            ' intIndex is the zero-based component position; it picks array entries and numbers
            ' the headings. intCount alternates between 1 and 2 to place components in two
            ' columns. With three components, row one holds components 1 and 2, and row two holds
            ' component 3 plus a padding cell.
            intIndex = 0
            intCount = 1

            strHTMLReportWO += "<table width='100%' border='0' cellspacing='0' style='background-color:white'>"
            For Each dr1 As DataRow In dtTable1.Rows
                If intCount = 1 Then
                    strHTMLReportWO += "<tr valign='top'>"
                End If
                strHTMLReportWO += "<td width='50%'>"

                ' From here intRecipeId is the component's recipe. The image and specifications
                ' above already used the combo's id.
                intRecipeId = CInt(dr1("RecipeId"))

                sql = "SELECT ProductId, RecipeId, Name,"
                sql += " FlowerRecipeId, HardgoodRecipeId"
                sql += " FROM qryRecipes"
                sql += " WHERE CompanyId = " + CompanyId.ToString
                sql += " AND RecipeId = " + intRecipeId.ToString

                cm.CommandText = sql

                dr = cm.ExecuteReader
                dr.Read()

                intFlowerRecipeId = CInt(dr("FlowerRecipeId"))
                intHardgoodRecipeId = CInt(dr("HardgoodRecipeId"))

                ' The heading uses this component's UPC name. A missing entry, or an unset array
                ' when UPCName was "-", throws and falls back to the component recipe's name.
                Try
                    strDescription = arrUPCName(intIndex).Trim()
                Catch ex As Exception
                    strDescription = CStr(dr("Name")).Trim
                End Try

                dr.Close()

                strHTMLReportWO += "<table width='310px' cellspacing='1'>"
                strHTMLReportWO += "<tr>"
                ' The units shown are the component's Quantity from the combo definition, not the
                ' work-order Pack.
                strHTMLReportWO += "<td class='recipeHeader'>" + (intIndex + 1).ToString() + "." + "&nbsp;" + WebUtility.HtmlEncode(strDescription) + "&nbsp;&nbsp;Units=" + CStr(dr1("Quantity")) + "</td>"
                strHTMLReportWO += "</tr>"
                strHTMLReportWO += "</table>"

                strHTMLReportWO += "<table width='100%' cellspacing='1'>"
                strHTMLReportWO += "<tr>"
                strHTMLReportWO += "<td colspan='6' class='header'>UPC Information</td>"
                strHTMLReportWO += "</tr>"

                strHTMLReportWO += "<tr>"
                strHTMLReportWO += "<td width='25' class='title'>No.</td>"

                ' Unlike the name, the UPC, date and price lists have no fallback. A list that is
                ' not "-" needs an entry for every component.
                If strUPCCode <> "-" Then
                    strHTMLReportWO += "<td width='85' align='center'>" + WebUtility.HtmlEncode(arrUPCCode(intIndex)) + "</td>"
                Else
                    strHTMLReportWO += "<td width='85' align='center'>" + WebUtility.HtmlEncode(strUPCCode) + "</td>"
                End If

                strHTMLReportWO += "<td width='30' class='title'>Date</td>"

                If strPullDate <> "-" Then
                    strHTMLReportWO += "<td width='85' align='center'>" + WebUtility.HtmlEncode(arrPullDate(intIndex)) + "</td>"
                Else
                    strHTMLReportWO += "<td width='85' align='center'>" + WebUtility.HtmlEncode(strPullDate) + "</td>"
                End If

                strHTMLReportWO += "<td width='35' class='title'>Price</td>"

                If strRetailPrice <> "-" Then
                    strHTMLReportWO += "<td align='center'>" + WebUtility.HtmlEncode(arrRetailPrice(intIndex)) + "</td>"
                Else
                    strHTMLReportWO += "<td align='center'>" + WebUtility.HtmlEncode(strRetailPrice) + "</td>"
                End If

                strHTMLReportWO += "</tr>"

                strHTMLReportWO += "</table>"

                sql = "SELECT * FROM qryFlowerRecipes WHERE FlowerRecipeId = " + intFlowerRecipeId.ToString
                sql += " ORDER BY Name"

                cm.CommandText = sql

                dr = cm.ExecuteReader

                strHTMLReportWO += "<table width='100%' cellspacing='1'>"
                strHTMLReportWO += "<tr>"
                strHTMLReportWO += "<td colspan='2' class='header'>Flowers Recipe</td>"
                strHTMLReportWO += "</tr>"

                strHTMLReportWO += "<tr>"
                strHTMLReportWO += "<td class='title'>Description</td>"
                strHTMLReportWO += "<td width='50' class='title' align='center'>Stems</td>"
                strHTMLReportWO += "</tr>"

                ' Flower lines are rendered exactly as in the plain-recipe branch, and each line
                ' is then also added to the summary.
                Do While dr.Read()
                    strDescription = CStr(dr("Name")).Trim
                    intTypeId = CInt(dr("TypeId").ToString())
                    intColorId = CInt(dr("ColorId").ToString())
                    intGradeId = CInt(dr("GradeId").ToString())
                    intVarietyId = CInt(dr("VarietyId").ToString())

                    strFlowerCode = objDataManagerJalreRia.GetJalreRiaFlowersFlowerCode(intTypeId, intGradeId, intColorId, intVarietyId)
                    strColorCode = objDataManagerJalreRia.GetJalreRiaFlowersColorCode(intTypeId, intGradeId, intColorId, intVarietyId)
                    strColorCodeAux = strFlowerCode + strColorCode

                    If CStr(dr("Grade")).Trim() <> "-" Then
                        strDescription += " " + CStr(dr("Grade")).Trim
                    End If

                    strDescription += " " + CStr(dr("Color")).Trim

                    If CStr(dr("Variety")).Trim() <> "-" Then
                        strDescription += " " + CStr(dr("Variety")).Trim
                    End If

                    strHTMLReportWO += "<tr>"
                    If strColorCodeAux.Trim() <> "" Then
                        strHTMLReportWO += "<td>" + WebUtility.HtmlEncode(strDescription) + " (" + WebUtility.HtmlEncode(strColorCodeAux) + ") </td>"
                    Else
                        strHTMLReportWO += "<td>" + WebUtility.HtmlEncode(strDescription) + "</td>"
                    End If
                    strHTMLReportWO += "<td align='center'>" + CStr(dr("Stems")) + "</td>"
                    strHTMLReportWO += "</tr>"

                    ' The summary key is the full description without the code. The same flower,
                    ' grade, color and variety in several components therefore merge, and the code
                    ' kept is the one from the first occurrence.
                    strFlowerCode = strDescription

                    ' The first occurrence sets the stem count and later ones add to it. For
                    ' example, 10 Rose Red Freedom in one component and 5 in another give 15 in
                    ' the summary.
                    If Not dicFlowers.ContainsKey(strFlowerCode) Then
                        objFlower = New DataManagerProduction.FlowersInformation
                        objFlower.Stems = CInt(dr("Stems"))
                        objFlower.Code = strColorCodeAux
                        dicFlowers.Add(strFlowerCode, objFlower)
                    Else
                        objFlower = CType(dicFlowers.Item(strFlowerCode), DataManagerProduction.FlowersInformation)
                        objFlower.Stems += dr("Stems")
                        dicFlowers.Item(strFlowerCode) = objFlower
                    End If
                Loop
                dr.Close()

                strHTMLReportWO += "</table>"

                sql = "SELECT tblHardgoodRecipes.HardgoodRecipeId, tblHardgoodRecipes.Type, tblHardgoodRecipes.HardgoodId, tblHardgoodRecipes.Quantity,"
                sql += " qryHardgoodItems.Code, qryHardgoodItems.Name, qryHardgoodItems.VendorCode "
                sql += " FROM tblHardgoodRecipes INNER JOIN"
                sql += " qryHardgoodItems ON tblHardgoodRecipes.Type = qryHardgoodItems.Type AND"
                sql += " tblHardgoodRecipes.HardgoodId = qryHardgoodItems.HardgoodId"
                sql += " WHERE HardgoodRecipeId = " + intHardgoodRecipeId.ToString

                cm.CommandText = sql

                dr = cm.ExecuteReader

                strHTMLReportWO += "<table width='100%' cellspacing='1'>"
                strHTMLReportWO += "<tr>"
                strHTMLReportWO += "<td colspan='2' class='header'>Hardgoods Recipe</td>"
                strHTMLReportWO += "</tr>"

                strHTMLReportWO += "<tr>"
                strHTMLReportWO += "<td class='title'>Description</td>"
                strHTMLReportWO += "<td width='50' class='title' align='center'>Qty</td>"
                strHTMLReportWO += "</tr>"

                Do While dr.Read()
                    strDescription = CStr(dr("Type")).Trim + " " + CStr(dr("Name")).Trim
                    If dr("VendorCode") IsNot DBNull.Value Then
                        strVendorCodeDr = CStr(dr("VendorCode")).Trim
                    Else
                        strVendorCodeDr = ""
                    End If

                    strHTMLReportWO += "<tr>"
                    If strVendorCodeDr.Trim() <> "" Then
                        strHTMLReportWO += "<td>" + WebUtility.HtmlEncode(strDescription) + " (" + WebUtility.HtmlEncode(strVendorCodeDr) + ") </td>"
                    Else
                        strHTMLReportWO += "<td>" + WebUtility.HtmlEncode(strDescription) + "</td>"
                    End If

                    strHTMLReportWO += "<td align='center'>" + CStr(dr("Quantity")) + "</td>"
                    strHTMLReportWO += "</tr>"

                    ' Hardgoods are keyed by "Type Name" and merge across components the same way,
                    ' with the vendor code taken from the first occurrence.
                    strCode = strDescription

                    If Not dicHardgoods.ContainsKey(strCode) Then
                        objHardgoods = New DataManagerProduction.HardgoodsInformation
                        objHardgoods.Quantity = CInt(dr("Quantity"))
                        objHardgoods.Code = strVendorCodeDr
                        dicHardgoods.Add(strCode, objHardgoods)
                    Else
                        objHardgoods = CType(dicHardgoods.Item(strCode), DataManagerProduction.HardgoodsInformation)
                        objHardgoods.Quantity += dr("Quantity")
                        dicHardgoods.Item(strCode) = objHardgoods
                    End If
                Loop

                dr.Close()

                strHTMLReportWO += "</table><br>"
                strHTMLReportWO += "</td>"
                ' The second column closes the table row and resets the toggle, so the next
                ' component starts a new row.
                If intCount = 2 Then
                    strHTMLReportWO += "</tr>"
                    intCount = 1
                Else
                    intCount = 2
                End If
                intIndex += 1
            Next
            ' An odd number of components leaves the last row open; an empty cell fills the second
            ' column and closes it.
            If intCount = 2 Then
                strHTMLReportWO += "<td></td></tr>"
            End If
            strHTMLReportWO += "</table>"
        End If
        Finally
        ' Runs whether or not a query failed, so the connection is released before any summary is
        ' built.
        If dr IsNot Nothing Then dr.Close()
        cn.Close()
        End Try
        ' Summaries exist only for combos, because only that branch fills the hashtables. A plain
        ' recipe ends with its own tables.
        If blnIsCombo Then
            'Summary Flowers
            strHTMLReportWO += "<br><table cellspacing='0' bgcolor='gray' style='position:relative;top:1px;border:1px gray solid;color:white;' width='170'>"
            strHTMLReportWO += "<tr align='center'>"
            strHTMLReportWO += "<td class='recipeHeader'><b>Flowers Summary</b></td>"
            strHTMLReportWO += "</tr>"
            strHTMLReportWO += "</table>"

            strHTMLReportWO += "<table cellspacing='1px' bgcolor='gray' width='630'>"

            strHTMLReportWO += "<tr align='center'>"
            strHTMLReportWO += "<td class='header'>Description</td>"
            strHTMLReportWO += "<td class='header' width='60px'>Stems</td>"
            strHTMLReportWO += "<td width='220'>Substitutions</td>"
            strHTMLReportWO += "</tr>"
            ' intSpecifications is reused as the running stem total. Hashtable enumeration order
            ' is not defined, so summary rows do not follow the order of the recipes.
            intSpecifications = 0
            For Each entry In dicFlowers
                strHTMLReportWO += "<tr bgcolor='white'>"
                objFlower = CType(entry.Value, DataManagerProduction.FlowersInformation)
                strFlowerCode = objFlower.Code

                If strFlowerCode.Trim() <> "" Then
                    strHTMLReportWO += "<td>" + WebUtility.HtmlEncode(entry.Key.ToString) + " (" + WebUtility.HtmlEncode(strFlowerCode) + ") </td>"
                Else
                    strHTMLReportWO += "<td>" + WebUtility.HtmlEncode(entry.Key.ToString) + "</td>"
                End If
                strHTMLReportWO += "<td align='center'>" + objFlower.Stems.ToString + "</td>"
                strHTMLReportWO += "<td align='center'>&nbsp;</td>"
                strHTMLReportWO += "</tr>"
                ' The stem count passes through ToString and is converted back to a number when
                ' added, so the total is the numeric sum of all summary rows.
                intSpecifications += objFlower.Stems.ToString
            Next
            strHTMLReportWO += "<tr bgcolor='white' style='font-weight:bold;'>"
            strHTMLReportWO += "<td align='right'>Total Stems&nbsp;</td>"
            strHTMLReportWO += "<td align='center'>" + intSpecifications.ToString + "</td>"
            strHTMLReportWO += "<td align='center'>&nbsp;</td>"
            strHTMLReportWO += "</tr>"
            strHTMLReportWO += "</table>"

            'Summary Hardgoods
            strHTMLReportWO += "<br><table cellspacing='0' bgcolor='gray' style='position:relative;top:1px;border:1px gray solid;color:white;' width='170'>"
            strHTMLReportWO += "<tr align='center'>"
            strHTMLReportWO += "<td class='recipeHeader'><b>Hardgoods Summary</b></td>"
            strHTMLReportWO += "</tr>"
            strHTMLReportWO += "</table>"

            strHTMLReportWO += "<table cellspacing='1px' bgcolor='gray' width='630'>"

            strHTMLReportWO += "<tr align='center'>"
            strHTMLReportWO += "<td class='header'>Description</td>"
            strHTMLReportWO += "<td class='header' width='60px'>Qty</td>"
            strHTMLReportWO += "<td width='220'>Substitutions</td>"
            strHTMLReportWO += "</tr>"

            ' The counter is reset so the hardgoods total counts quantities only.
            intSpecifications = 0
            For Each entry In dicHardgoods
                strHTMLReportWO += "<tr bgcolor='white'>"
                objHardgoods = CType(entry.Value, DataManagerProduction.HardgoodsInformation)
                strHardgoodCode = objHardgoods.Code

                If strHardgoodCode.Trim() <> "" Then
                    strHTMLReportWO += "<td>" + WebUtility.HtmlEncode(entry.Key.ToString) + " (" + WebUtility.HtmlEncode(strHardgoodCode) + ") </td>"
                Else
                    strHTMLReportWO += "<td>" + WebUtility.HtmlEncode(entry.Key.ToString) + "</td>"
                End If

                strHTMLReportWO += "<td align='center'>" + objHardgoods.Quantity.ToString + "</td>"
                strHTMLReportWO += "<td align='center'>&nbsp;</td>"
                strHTMLReportWO += "</tr>"
                intSpecifications += objHardgoods.Quantity.ToString
            Next
            strHTMLReportWO += "<tr bgcolor='white' style='font-weight:bold;'>"
            strHTMLReportWO += "<td align='right'>Total Qty&nbsp;</td>"
            strHTMLReportWO += "<td align='center'>" + intSpecifications.ToString + "</td>"
            strHTMLReportWO += "<td align='center'>&nbsp;</td>"
            strHTMLReportWO += "</tr>"
            strHTMLReportWO += "</table>"
        End If
        ' Returns an HTML fragment without html or body tags. It relies on the page that shows it
        ' for the recipeHeader, header and title styles and for the relative image path.
        Return strHTMLReportWO
    End Function

End Class

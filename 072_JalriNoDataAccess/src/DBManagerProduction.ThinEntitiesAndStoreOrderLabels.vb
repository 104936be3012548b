' Reads production records (subtasks, tasks, work groups, work orders, resources, products and
' costs) from SQL Server into business objects, and builds and prints store order shipping labels.
' Most getters open their own connection, run one query, pass each reader row to a private Load
' helper, and close the reader, connection and command in Finally. Single-row getters return
' Nothing when no row matches. Loaders call getters again, so loading a work order opens further
' connections for its task and subtask while the first reader is still open.
' PrintStoreOrderShippingLabels gathers company, order, customer, printer and template, then
' appends one filled template copy per finished box and sends the whole text to the printer in one
' call.
Imports JalriNo.Common.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.General.BusinessEntities
Imports System.Security.Cryptography
Imports JalriNo.Products.DataAccess
Imports JalriNo.Companies.DataAccess

Partial Public Class DBManagerProduction
    Inherits DBManagerCommon

    ''' <summary>
    ''' Returns every subtask whose ProductionTaskId equals TaskId, in the order the reader yields
    ''' them, or an empty list when none match. The Finally closes the reader only if it is still
    ''' open, then releases the connection and command, and any error is rethrown to the caller.
    ''' </summary>
    Public Function GetProductionSubTasks(ByVal TaskId As Integer) As List(Of ProductionSubTask)

        Dim cnn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim rd As SqlClient.SqlDataReader = Nothing
        Dim strSQL As String = ""
        Dim list As New List(Of ProductionSubTask)

        cnn.Open()
        cmd.Connection = cnn

        strSQL = " Select * FROM tblProductionSubTasks WHERE ProductionTaskId = " & TaskId.ToString

        cmd.CommandText = strSQL

        Try

            rd = cmd.ExecuteReader
            While rd.Read
                list.Add(LoadProductionSubTask(rd))
            End While

        Catch ex As Exception

            Throw ex

        Finally

            If rd IsNot Nothing AndAlso Not rd.IsClosed Then rd.Close()
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()

        End Try

        Return list

    End Function

    ''' <summary>
    ''' Runs the GetBoxesWOMRP procedure for one programming id and parses its single scalar result
    ''' as an Integer. The Using releases the connection even when parsing fails, and a result that
    ''' is not numeric text makes Integer.Parse throw.
    ''' </summary>
    Public Function GetProductionWorkOrderLineBoxesProducedMRP(ByVal programmingId As Integer) As Integer
        Dim result As Integer
        Dim rd As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        Using cnn As New SqlClient.SqlConnection(ConnString)
            cmd.Connection = cnn
            cmd.Connection.Open()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "GetBoxesWOMRP"
            ' The parameter name is sent exactly as written, so it must match the name the
            ' procedure declares.
            cmd.Parameters.AddWithValue("@ProgramingId", programmingId)
            result = Integer.Parse(cmd.ExecuteScalar())
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Returns the subtask built from the first matching row, or Nothing when no row matches; the
    ''' object created at declaration is replaced in both branches.
    ''' </summary>
    Public Function GetProductionSubTask(ByVal ProductionSubTaskId As Integer) As ProductionSubTask

        Dim cnn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim rd As SqlClient.SqlDataReader = Nothing
        Dim strSQL As String = ""
        Dim subtask As New ProductionSubTask

        cnn.Open()
        cmd.Connection = cnn

        strSQL = " Select * FROM tblProductionSubTasks WHERE ProductionSubTaskId = " & ProductionSubTaskId.ToString

        cmd.CommandText = strSQL

        Try

            rd = cmd.ExecuteReader
            If rd.Read Then
                subtask = LoadProductionSubTask(rd)
            Else
                subtask = Nothing
            End If

        Catch ex As Exception

            Throw ex

        Finally

            If rd IsNot Nothing Then rd.Close()
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()

        End Try

        Return subtask

    End Function

    ''' <summary>
    ''' Maps one tblWorkOrders row to a ThinWorkOrder. Task and subtask are not read from this row
    ''' but fetched by id through GetThinTask and GetProductionSubTask, each opening its own
    ''' connection, so one work order costs up to three queries.
    ''' </summary>
    Private Function LoadThinWorkOrder(ByVal DataReader As IDataReader) As ThinWorkOrder

        Dim entity As New ThinWorkOrder
        Dim managerHumanResources As New DBManagerHumanResources(ConnString)

        entity.Id = FormatLoadEntitieInteger(DataReader("WorkOrderId"))
        entity.CompanyId = FormatLoadEntitieInteger(DataReader("CompanyId"))
        entity.ResorceName = FormatLoadEntitieString(DataReader("Employee"))
        entity.DateAssign = FormatLoadEntitieDate(DataReader("DateAssigned"))
        entity.DateFinish = FormatLoadEntitieDate(DataReader("DateFinished"))
        ' CType accepts any integer here, including one with no named PaymentType member.
        entity.PaymentType = CType(FormatLoadEntitieInteger(DataReader("PaymentTypeId")), PaymentType)
        entity.Payment = FormatLoadEntitieDouble(DataReader("Payment"))
        entity.Task = GetThinTask(DataReader("TaskId"))
        entity.AdditionalTask = FormatLoadEntitieString(DataReader("AdditionalTasks"))
        ' A NULL SubTaskId skips the extra query and leaves SubTask as Nothing.
        If Not DataReader("SubTaskId") Is DBNull.Value Then
            entity.SubTask = GetProductionSubTask(DataReader("SubTaskId"))
        Else
            entity.SubTask = Nothing
        End If
        entity.Length = FormatLoadEntitieString(DataReader("Length"))
        entity.Comments = FormatLoadEntitieString(DataReader("Comments"))
        entity.CreatedBy = FormatLoadEntitieString(DataReader("CreatedBy"))
        entity.CreationDate = FormatLoadEntitieString(DataReader("DateCreated"))
        entity.AssignedBy = FormatLoadEntitieString(DataReader("AssignedBy"))

        Return entity

    End Function

    ''' <summary>
    ''' Runs GetProductWorkOrderLinesNewMRP and hands only the first returned row to
    ''' DBManagerProducts.LoadThinProductNewModel; any further rows are ignored, and Nothing is
    ''' returned when there are none. The nested Usings close the reader before the connection.
    ''' </summary>
    Public Function GetProductNewMRP(ByVal ProgramingId As Integer) As ThinProduct
        Dim result As ThinProduct
        Dim rd As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        Using cnn As New SqlClient.SqlConnection(ConnString)
            cmd.Connection = cnn
            cmd.Connection.Open()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "GetProductWorkOrderLinesNewMRP"
            cmd.Parameters.AddWithValue("@ProgramingId", ProgramingId)
            Using DataReader As IDataReader = cmd.ExecuteReader()
                Dim managerProducts As New DBManagerProducts(ConnString)
                If DataReader.Read Then
                    result = managerProducts.LoadThinProductNewModel(DataReader)
                Else
                    result = Nothing
                End If
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Maps Id, Name and TypeId from the current row, casting TypeId to ResourceType.
    ''' </summary>
    Private Function LoadThinResource(ByVal DataReader As IDataReader) As ThinResource

        Dim entity As New ThinResource

        entity.Id = FormatLoadEntitieInteger(DataReader("Id"))
        entity.Name = FormatLoadEntitieString(DataReader("Name"))

        entity.Type = CType(FormatLoadEntitieInteger(DataReader("TypeId")), ResourceType)

        Return entity

    End Function

    ''' <summary>
    ''' Maps the TaskId, CompanyId, Name and Labor columns of a tblProductionTasks row.
    ''' </summary>
    Private Function LoadThinTask(ByVal DataReader As IDataReader) As ThinTask

        Dim entity As New ThinTask

        entity.Id = FormatLoadEntitieInteger(DataReader("TaskId"))
        entity.CompanyId = FormatLoadEntitieInteger(DataReader("CompanyId"))
        entity.Name = FormatLoadEntitieString(DataReader("Name"))
        entity.Labor = FormatLoadEntitieDouble(DataReader("Labor"))

        Return entity

    End Function

    ''' <summary>
    ''' Maps a tblProductionGroups row; the leader is loaded through
    ''' DBManagerHumanResources.GetThinEmployee, one more query per group, only when GroupLeaderId
    ''' is not NULL.
    ''' </summary>
    Private Function LoadThinWorkGroup(ByVal DataReader As IDataReader) As ThinWorkGroup

        Dim entity As New ThinWorkGroup
        Dim managerHumanResources As New DBManagerHumanResources(ConnString)

        entity.Id = FormatLoadEntitieInteger(DataReader("GroupId"))
        entity.CompanyId = FormatLoadEntitieInteger(DataReader("CompanyId"))
        entity.Name = FormatLoadEntitieString(DataReader("Name"))
        If Not DataReader("GroupLeaderId") Is DBNull.Value Then
            entity.Leader = managerHumanResources.GetThinEmployee(DataReader("GroupLeaderId"))
        Else
            entity.Leader = Nothing
        End If


        Return entity

    End Function

    ''' <summary>
    ''' Returns the work group with the given GroupId, with its leader loaded, or Nothing when no
    ''' row matches.
    ''' </summary>
    Public Function GetThinWorkGroup(ByVal GroupId As Integer) As ThinWorkGroup

        Dim cnn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim rd As IDataReader = Nothing
        Dim entity As New ThinWorkGroup
        Dim strSQL As String = "Select * FROM tblProductionGroups WHERE GroupId = " & GroupId.ToString

        cnn.Open()
        cmd.Connection = cnn

        cmd.CommandText = strSQL
        Try

            rd = cmd.ExecuteReader

            If rd.Read Then
                entity = LoadThinWorkGroup(rd)
            Else
                entity = Nothing
            End If

        Catch ex As Exception

            Throw ex

        Finally

            If rd IsNot Nothing Then rd.Close()
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()

        End Try

        Return entity

    End Function

    ''' <summary>
    ''' Returns the task with the given TaskId, or Nothing when no row matches; LoadThinWorkOrder
    ''' relies on this for each work order's Task.
    ''' </summary>
    Public Function GetThinTask(ByVal TaskId As Integer) As ThinTask

        Dim cnn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim rd As IDataReader = Nothing
        Dim entity As New ThinTask
        Dim strSQL As String = "Select * FROM tblProductionTasks WHERE TaskId = " & TaskId.ToString

        cnn.Open()
        cmd.Connection = cnn

        cmd.CommandText = strSQL
        Try

            rd = cmd.ExecuteReader

            If rd.Read Then
                entity = LoadThinTask(rd)
            Else
                entity = Nothing
            End If

        Catch ex As Exception

            Throw ex

        Finally

            If rd IsNot Nothing Then rd.Close()
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()

        End Try

        Return entity

    End Function

    ''' <summary>
    ''' Chooses the lookup by resource type. The Employee and WorkGroup branches replace the entity
    ''' with the object their getter returns, so the Type set above survives only for a type not
    ''' listed, which comes back with Type alone and no Id or Name. WorkStation always yields
    ''' Nothing.
    ''' </summary>
    Public Function GetThinResource(ByVal ResourceId As Integer, ByVal ResourceType As ResourceType) As ThinResource

        Dim entity As New ThinResource
        entity.Type = ResourceType

        Select Case ResourceType
            Case ResourceType.Employee
                Dim managerHumanResources As New DBManagerHumanResources(ConnString)
                entity = managerHumanResources.GetThinEmployee(ResourceId)
            Case ResourceType.WorkGroup
                entity = GetThinWorkGroup(ResourceId)
            Case ResourceType.WorkStation
                Return Nothing
        End Select

        Return entity

    End Function

    ''' <summary>
    ''' Returns the work order with the given id, fully loaded by LoadThinWorkOrder, or Nothing when
    ''' no row matches.
    ''' </summary>
    Public Function GetThinWorkOrder(ByVal WorkOrderId As Integer) As ThinWorkOrder

        Dim cnn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim rd As IDataReader = Nothing
        Dim entity As New ThinWorkOrder
        Dim strSQL As String = "Select * FROM tblWorkOrders WHERE WorkOrderId = " & WorkOrderId.ToString

        cnn.Open()
        cmd.Connection = cnn

        cmd.CommandText = strSQL
        Try

            rd = cmd.ExecuteReader

            If rd.Read Then
                entity = LoadThinWorkOrder(rd)
            Else
                entity = Nothing
            End If

        Catch ex As Exception

            Throw ex

        Finally

            If rd IsNot Nothing Then rd.Close()
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()

        End Try

        Return entity

    End Function

    Public Function PrintStoreOrderShippingLabels(ByVal StoreOrderId As Integer, ByVal PalletId As Integer) As Boolean

        Dim managerCompanies As New DBManagerCompanies(ConnString)
        Dim managerSales As New DBManagerSales(ConnString)
        Dim managerCustomers As New DBManagerCustomers(ConnString)
        Dim managerPrinting As New DBManagerPrinting(ConnString)
        ' The company printed on the labels is the global company id, not a company read from the
        ' store order.
        Dim CompanyId As Integer = managerCompanies.GetGlobalCompanyId
        Dim Company As ThinCompany
        Dim StoreOrder As ThinStoreOrder
        Dim Customer As JalriNo.BusinessEntities.Customer
        Dim dt As DataTable
        Dim Printer As Printer
        Dim Script As String
        Dim strList As String = ""
        Dim strCarrier As String = ""
        Dim intBoxesPerLine As Integer = 0
        Dim UPC As UPCLabel
        Dim BoxesCounter As Integer
        Dim BoxId As String
        Dim WOLListEmployeeInitials As String
        Dim strEmployee As String

        Company = managerCompanies.GetThinCompany(CompanyId)
        StoreOrder = managerSales.GetThinStoreOrder(StoreOrderId)
        Customer = managerCustomers.GetCustomer(StoreOrder.StoreId)
        ' Box rows come ordered by LineId then BoxId, so labels print grouped by order line;
        ' PalletId follows the -1 and -2 rules of GetStoreOrderFinishProductBoxes.
        dt = GetStoreOrderFinishProductBoxes(StoreOrder.Id, PalletId)

        ' The printer is looked up by the printing task name and zone -1.
        Printer = managerPrinting.GetPrinterByPrintingTaskAndZone("Store Order Labels", -1)
        strList = ""


        ' The template depends on both the printer model and the customer's shipping label type,
        ' and this one template is reused for every box label.
        Script = managerPrinting.GetShippingLabelScriptTemplate(Printer.Model.Id, Customer.ShippingLabelTypeId)

        'Replace Template Fields with Store Order Data
        'Replace Company data
        Script = Script.Replace("<Company>", Company.Name)
        ' Company and order tags are filled once in the template before the loop, so every copy
        ' appended later already carries them.
        Script = Script.Replace("<CompanyTollFree>", Company.Address.TollFree)
        Script = Script.Replace("<CompanyStreet>", Company.Address.Street)
        Script = Script.Replace("<CompanyCity>", Company.Address.City)
        Script = Script.Replace("<CompanyState>", Company.Address.State)
        Script = Script.Replace("<CompanyZipCode>", Company.Address.ZipCode)

        'Replace Customer Data
        If Not Customer.Location Is Nothing Then
            Script = Script.Replace("<Customer>", Customer.Name)
            Script = Script.Replace("<ShippingStreet>", Customer.Location.Address)
            Script = Script.Replace("<ShippingCity>", Customer.Location.City)
            Script = Script.Replace("<ShippingState>", Customer.Location.State.Code)
            Script = Script.Replace("<ShippingZipCode>", Customer.Location.ZipCode)

        Else
            Script = Script.Replace("<Customer>", "")
            Script = Script.Replace("<ShippingStreet>", "")
            Script = Script.Replace("<ShippingCity>", "")
            Script = Script.Replace("<ShippingState>", "")
            Script = Script.Replace("<ShippingZipCode>", "")
        End If

        'Replace Store Order Data
        Script = Script.Replace("<Order>", StoreOrder.Id.ToString("#000000"))
        Script = Script.Replace("<PONumber>", StoreOrder.PONumber)
        ' DueDay is the day of the month without padding, e.g. "5"; in DueDate the "/" in the
        ' format is replaced by the current culture's date separator.
        Script = Script.Replace("<DueDay>", StoreOrder.DueDate.Day.ToString)
        Script = Script.Replace("<DueDate>", StoreOrder.DueDate.ToString("MM/dd/yyyy"))
        If Not StoreOrder.Carrier Is Nothing Then
            Script = Script.Replace("<Carrier>", StoreOrder.Carrier.Name)
        Else
            Script = Script.Replace("<Carrier>", "")
        End If

        intBoxesPerLine = 0


        For Each dr As DataRow In dt.Rows

            ' Initials come from Employee when it is set and from ProductionGroup otherwise,
            ' taking the first character of each space-separated word; "Ana  Maria Lopez" gives
            ' "AML", because the empty piece between the double space is skipped.
            WOLListEmployeeInitials = ""
            If Not dr("Employee") Is DBNull.Value Then
                strEmployee = CType(dr("Employee"), String)
                strCarrier = CType(dr("Employee"), String)
            Else
                strCarrier = CType(dr("ProductionGroup"), String)
            End If

            If strCarrier <> "" Then
                Dim strs() As String = strCarrier.Split(" "c)
                For Each item In strs
                    If item <> "" Then
                        WOLListEmployeeInitials &= item.Substring(0, 1)
                    End If
                Next
            End If

            ' The UPC data is looked up per row through the row's LineId.
            UPC = managerSales.GetSaleOrderLineUPCBox(dr("LineId"))


            ' Each row appends a new copy of the template, and the Replace calls below run
            ' over the whole accumulated text. This works only when earlier labels have no
            ' tags left. A tag left unreplaced in an earlier copy takes the value of a later
            ' row, so type 21 clears <GS1-128> when the UPC is too short.
            strList &= Script
            ' For label type 21 a 14-digit code is built by prefixing "10" to the first 11 UPC
            ' characters and appending the check digit from CalculateChecksumDigitGTIN13. For UPC
            ' "01234567890" the readable text becomes "1 0012345 67890 " followed by the check
            ' digit.
            If Customer.ShippingLabelTypeId = 21 And UPC.Number.Length >= 11 Then
                Dim CheckSumDigit As Integer = CalculateChecksumDigitGTIN13("10" & Left(UPC.Number, 11))
                Dim UPCString As String
                If UPC.Number.Length >= 11 Then

                    Dim OnlyNumbers As String = UPC.Number.Trim()
                    ' Overwriting UPC.Number means the <UPC> tag below prints the 14-digit form
                    ' for type 21 labels.
                    UPC.Number = "10" & Left(UPC.Number.Trim, 11) & CheckSumDigit.ToString
                    UPCString = "1 0" + OnlyNumbers.Trim.Substring(0, 6) + " " + OnlyNumbers.Trim.Substring(6, 5) + " " + CheckSumDigit.ToString
                    strList = strList.Replace("<GS1-128>", UPCString)

                Else
                    UPCString = ""
                    UPC.Number = ""
                End If

            ElseIf Customer.ShippingLabelTypeId = 21 Then
                strList = strList.Replace("<GS1-128>", "")
            End If

            ' BoxesCounter is the total for this store and line, padded to four digits, e.g. 12
            ' gives "0012"; <OrderBoxes> uses the order total with the same padding.
            BoxesCounter = managerSales.GetStoreOrderLineTotalBoxes(StoreOrder.StoreId, dr("LineId"))

            strList = strList.Replace("<Slot>", dr("Slot").ToString.Trim)
            strList = strList.Replace("<Product>", dr("Name").ToString.Trim)
            strList = strList.Replace("<BoxCode>", dr("BoxCode").ToString.Trim)
            strList = strList.Replace("<Pack>", dr("Pack").ToString.Trim)
            ' DBNull.ToString returns an empty string, so a row without an employee prints an
            ' empty <Employee> tag.
            strList = strList.Replace("<Employee>", dr("Employee").ToString.Trim)
            strList = strList.Replace("<LineBoxes>", BoxesCounter.ToString("#0000"))
            strList = strList.Replace("<OrderBoxes>", StoreOrder.TotalBoxes.ToString("#0000"))
            strList = strList.Replace("<PullDate>", UPC.PullDate)
            strList = strList.Replace("<UPC>", UPC.Number)
            strList = strList.Replace("<RetailPrice>", UPC.RetailPrice)
            strList = strList.Replace("<WOEmployeeInitial>", WOLListEmployeeInitials)

            ' VendorCode is optional per row and is blanked when NULL so the tag never remains for
            ' a later copy.
            If Not dr("VendorCode") Is DBNull.Value Then
                strList = strList.Replace("<VendorCode>", dr("VendorCode").ToString.Trim)
            Else
                strList = strList.Replace("<VendorCode>", "")
            End If

            If Not dr("ExternalSequenceNumber") Is DBNull.Value Then
                ' The sequence number is parsed and padded to two digits, e.g. 7 gives "07".
                strList = strList.Replace("<ExternalSequenceNumber>", Integer.Parse(CStr(dr("ExternalSequenceNumber"))).ToString("#00"))
            Else
                strList = strList.Replace("<ExternalSequenceNumber>", "")
            End If


            ' BoxId is padded to ten digits, e.g. 4521 gives "0000004521".
            BoxId = Integer.Parse(CStr(dr("BoxId"))).ToString("#0000000000")
            strList = strList.Replace("<BoxId>", BoxId)


        Next

        ' All labels go to the printer as one concatenated script, and the Boolean from
        ' DBManagerPrinting.Print is the result; with no box rows the text sent is empty.
        Return DBManagerPrinting.Print(Printer.Name, strList)

    End Function

    ''' <summary>
    ''' Builds the finished-box query for one store order: PalletId -1 applies no pallet filter, -2
    ''' selects boxes with no pallet, and any other value selects that pallet only. Rows are ordered
    ''' by line, then by box.
    ''' </summary>
    Private Function GetStoreOrderFinishProductBoxes(ByVal StoreOrderId As Integer, ByVal PalletId As Integer) As DataTable

        Dim strSQL As String = ""


        strSQL = strSQL & " Select * FROM qryFinishedProductReport "

        strSQL = strSQL & " WHERE ZoneId  >= - 1  And  StoreOrderId = " & StoreOrderId.ToString

        If PalletId <> -1 Then
            If PalletId = -2 Then
                strSQL = strSQL & " And PalletId Is NULL "
            Else
                strSQL = strSQL & " And PalletId = " & PalletId.ToString
            End If

        End If

        strSQL = strSQL & " ORDER BY LineId ASC, BoxId ASC "

        Return GetDataTable(strSQL)


    End Function

    ''' <summary>
    ''' ISNULL turns a NULL script into an empty string, but when no row matches the printer model
    ''' and label id, ExecuteScalar returns Nothing and so does this method.
    ''' PrintStoreOrderShippingLabels reads its template through DBManagerPrinting instead.
    ''' </summary>
    Public Function GetShippingLabelTemplate(ByVal PrinterModelId As Integer, ByVal ShippingLabelId As Integer) As String

        Dim strTemplate As String = ""
        Dim cnn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim strScript As String = ""

        strTemplate = "Select ISNULL(Script,'') FROM tblShippingLabelPrinterModelScripts "
        strTemplate = strTemplate & " WHERE PrinterModelId = " & PrinterModelId.ToString & " AND ShippingLabelId = " & ShippingLabelId.ToString

        cmd.Connection = cnn
        cmd.Connection.Open()

        Try

            cmd.CommandType = CommandType.Text
            cmd.CommandText = strTemplate
            strScript = cmd.ExecuteScalar

        Catch ex As Exception

            Throw ex

        Finally

            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()

        End Try

        Return strScript

    End Function

    ''' <summary>
    ''' Returns the distinct pallet ids, in ascending order, of inventory rows whose line belongs to
    ''' the store order's order and whose CustomerId equals the order's StoreId.
    ''' </summary>
    Public Function GetStoreOrderPallets(ByVal StoreOrderId As Integer) As List(Of Integer)


        Dim strSQL As String = ""
        Dim cnn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim rd As SqlClient.SqlDataReader = Nothing
        Dim list As New List(Of Integer)

        cnn.Open()
        cmd.Connection = cnn

        Try

            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT DISTINCT PalletId FROM tblFinalProductInventory WHERE  LineId IN(SELECT LineId FROM tblOrderLines WHERE OrderId = (SELECT OrderId FROM tblStoreOrders WHERE StoreOrderId = " & StoreOrderId.ToString & ")) AND  CustomerId =  (SELECT StoreId FROM tblStoreOrders WHERE StoreOrderId = " & StoreOrderId.ToString & ") ORDER BY PalletId ASC "
            rd = cmd.ExecuteReader

            While rd.Read

                ' NULL pallet ids are dropped, so boxes with no pallet, selected by PalletId -2
                ' elsewhere, never appear in this list.
                If Not rd("PalletId") Is DBNull.Value Then
                    list.Add(CType(rd("PalletId"), Integer))
                End If

            End While

        Catch ex As Exception

            Throw ex

        Finally

            If rd IsNot Nothing Then
                If Not rd.IsClosed Then
                    rd.Close()
                End If
            End If

            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()

        End Try


        Return list

    End Function

    ''' <summary>
    ''' Every row read overwrites the entity, so the last row the server returns wins; with no rows
    ''' a new empty BaseProductionCost is returned rather than Nothing.
    ''' </summary>
    Public Function GetBaseProductionCost() As BaseProductionCost
        Dim cnn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim rd As IDataReader = Nothing
        Dim strSQL As String
        Dim entity As New BaseProductionCost
        cnn.Open()
        cmd.Connection = cnn
        cmd.CommandText = "SELECT * FROM tblBaseProductionCost"
        Try
            rd = cmd.ExecuteReader
            While rd.Read()
                entity = LoadBaseProductionCost(rd)
            End While
        Catch ex As Exception
            entity = Nothing
            Throw ex
        Finally
            If rd IsNot Nothing Then
                If Not rd.IsClosed Then
                    rd.Close()
                End If
            End If
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()

        End Try
        Return entity

    End Function

    ''' <summary>
    ''' Returns the weekly cost rows for the given week ids, one entry per matching row.
    ''' </summary>
    Public Function GetWeeklyProductionCosts(ByVal ListWeekIds As List(Of Integer)) As List(Of WeeklyProductionCost)

        Dim cnn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim rd As IDataReader = Nothing
        Dim strSQL As String
        Dim list As New List(Of WeeklyProductionCost)
        Dim str As String = ""

        ' The ids are joined with commas and the trailing comma trimmed, e.g. 3, 4, 7 gives
        ' "3,4,7" and the clause IN(3,4,7). An empty list gives "IN()", which SQL Server rejects
        ' as a syntax error that is rethrown here, so callers must pass at least one id.
        For Each item In ListWeekIds
            str &= item.ToString & ","
        Next
        str = str.TrimEnd(","c)

        cnn.Open()
        cmd.Connection = cnn
        cmd.CommandText = "SELECT * FROM tblWeeklyProductionCosts WHERE WeekId IN(" & str & ")"
        Try
            rd = cmd.ExecuteReader
            While rd.Read()
                list.Add(LoadWeeklyProductionCost(rd))
            End While
        Catch ex As Exception
            list = Nothing
            Throw ex
        Finally
            If rd IsNot Nothing Then
                If Not rd.IsClosed Then
                    rd.Close()
                End If
            End If
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()

        End Try
        Return list

    End Function

End Class

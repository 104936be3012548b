' Data access for production work orders: creating a work order for an order line, correcting its
' dates and payment afterwards, reading work orders and their boxes, deleting boxes, and sending
' raw text to a named printer. Creating a work order first closes the employee's or group's open
' work. It then writes the work order row, sets the line's UPCType and, depending on the line's
' label printing mode, adds one tblFinalProductInventory row per box. For a work group it also
' adds one tblProductionWork row per member. Each method opens its own connection from the
' inherited ConnString, and the write methods run inside one SqlTransaction that is rolled back on
' failure.
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.data.sqlTypes
Imports System.Data.SqlTypes.SqlString
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.DataAccess
Imports JalriNo.Tools
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Edi.BusinessEntities
Imports System.Net.Mail
Imports System.Web.UI
Imports JalriNo.GS1.Controller


Partial Public Class DataManagerProduction
	Inherits DataManagerCommon

    ''' <summary>
    ''' Crea un Work Order para un linea cualquiera de un pedido.
    ''' </summary>
    ''' <param name="WorkOrderId">Numero unico del work order. </param> 
    ''' <param name="CompanyId">Numero de la compania. </param>  
    ''' <param name="EmployeeId">Numero del empleado que se le asigna el WO. </param>	  
    ''' <param name="Employee">Nombre del empleado que se le asigna el WO. </param>	  
    ''' <param name="LineId">Linea del pedido. </param>	 
    ''' <param name="Boxes">Cantidad de cajas a crear. </param>	 
    ''' <param name="PaymentType">Forma de pago. </param>	
    ''' <param name="Payment">Pago asignado. </param>	  
    ''' <param name="TaskId">Numeor de la tarea. </param>
    ''' <param name="IsWorkGroup">Identifica si el WO es asignado a un grupo de trabajo o no. </param>		  
    Public Sub InsertWorkOrder(ByRef WorkOrderId As Integer, ByVal CompanyId As Integer, ByVal EmployeeId As Integer, ByVal Employee As String, _
                               ByVal LineId As Integer, ByVal Boxes As Integer, ByVal PaymentType As PaymentTypes, ByVal Payment As Single, _
                               ByVal TaskId As TaskTypes, ByVal AdditionalTasks As String, ByVal UPCType As Integer, ByVal Length As String, _
                               ByVal IsWorkGroup As Boolean, ByVal CreatedBy As String, ByVal Comments As String, ByVal SubTaskId As Object)
        ' The id that GetNextID returns for tblWorkOrders is written into the new row and also
        ' handed back to the caller through the ByRef WorkOrderId parameter.
        WorkOrderId = GetNextID("tblWorkOrders", "WorkOrderId", "CompanyId", CompanyId.ToString)

        ' BoxId is the first id for the box rows and is incremented once per inserted box, so a
        ' start of 500 with Boxes = 3 gives boxes 500, 501 and 502.
        Dim BoxId As Integer = GetNextID("tblFinalProductInventory", "BoxId", "CompanyId", CompanyId.ToString)
        Dim SL As New DataManagerSales(Me.ConnString)
        Dim Query As String
        Dim UPCMode As Boolean

        ' Seconds are forced to 00 and the invariant culture is used, so 14:37:52 becomes
        ' "...T14:37:00". The same timestamp closes the previous work and starts the new work, so
        ' an old finish equals the new start.
        Dim DateAssigned As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)
        Dim cn As New SqlConnection(Me.ConnString)
        Dim cm As New SqlCommand
        Dim trans As SqlTransaction

        Dim da As SqlDataAdapter
        Dim BoxesCount As Integer
        Dim dt As New DataTable
        ' The connection string is assigned to DataManagerSettings before GetProductionSettings is
        ' called, so the settings row is read from the same database.
        DataManagerSettings.ConnString = Me.ConnString

        Dim drGroup As DataRow
        Dim dt1 As DataTable
        Dim dr As DataRow
        Dim obj As Object
        Dim LeaderId As String
        Dim Leader As String

        Dim dr1 As DataRow
        Dim ShipMode As JalriNo.Enums.ShippingMode
        Dim InvoiceMode As JalriNo.Enums.InvoicingMode
        Dim PrintMode As JalriNo.Enums.LabelPrintingMode

        ' dr1 supplies DefaultStorageZone for the box rows, and PrintMode decides below whether
        ' box rows are created at all. Both are read before this method's connection is opened.
        dr1 = DataManagerSettings.GetProductionSettings()
        SL.GetOrderModesByLineId(LineId, ShipMode, InvoiceMode, PrintMode)

        Try
        cn.Open()

        If IsWorkGroup = True Then
            ' In group mode EmployeeId carries the group id. The members are loaded into dt before
            ' the transaction begins and are used at the end to write one tblProductionWork row
            ' each. Rows without an EmployeeId are excluded.
            Query = "SELECT * FROM qryProductionGroupsAndEmployees WHERE CompanyId = " & CompanyId.ToString
            Query = Query & " AND EmployeeId IS NOT NULL"
            Query = Query & " AND GroupId = " & EmployeeId.ToString
            da = New SqlDataAdapter(Query, cn)
            da.Fill(dt)
        End If

        ' These strings, and Comments further down, go into the SQL below with no quotes added
        ' here. They pass through FormatToSQL first.
        FormatToSQL(DateAssigned)
        FormatToSQL(AdditionalTasks)
        FormatToSQL(Length)
        FormatToSQL(Employee)

            ' Every following statement shares this transaction, so the closing of old work, the
            ' new work order, the box rows and the member rows are committed or rolled back
            ' together. The 900 timeout is in seconds and applies to each command.
            trans = cn.BeginTransaction
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = trans
            cm.CommandTimeout = 900

            'Terminar las tareas anteriores
            If IsWorkGroup = False Then
                ' Individual mode closes every open, non-group work order of this employee and
                ' every open tblProductionWork row of the employee. After this call, the new order
                ' is the employee's only open individual order.
                Query = "UPDATE tblWorkOrders SET DateFinished = " & DateAssigned
                Query = Query & " WHERE EmployeeId = " & EmployeeId.ToString
                Query = Query & " AND CompanyId = " & CompanyId.ToString
                Query = Query & " AND WorkGroupId IS NULL"
                Query = Query & " AND DateFinished IS NULL"

                cm.CommandText = Query
                cm.ExecuteNonQuery()

                Query = "UPDATE tblProductionWork SET DateFinished = " & DateAssigned
                Query = Query & " WHERE EmployeeId = " & EmployeeId.ToString
                Query = Query & " AND CompanyId = " & CompanyId.ToString
                Query = Query & " AND DateFinished IS NULL"

                cm.CommandText = Query
                cm.ExecuteNonQuery()
            Else
                'Remover el work order del empleado asignado cuando el WO es asignado a un workgroup
                Query = "UPDATE tblWorkOrders SET DateFinished = " & DateAssigned
                ' A group's work order stores the group id in EmployeeId with WorkGroupId set, so
                ' this closes the group's previous open work order. The next statement closes the
                ' open member rows by WorkGroupId.
                Query = Query & " WHERE EmployeeId = " & EmployeeId.ToString
                Query = Query & " AND CompanyId = " & CompanyId.ToString
                Query = Query & " AND WorkGroupId IS NOT NULL"
                Query = Query & " AND DateFinished IS NULL"

                cm.CommandText = Query
                cm.ExecuteNonQuery()

                Query = "UPDATE tblProductionWork SET DateFinished = " & DateAssigned
                Query = Query & " WHERE WorkGroupId = " & EmployeeId.ToString
                Query = Query & " AND CompanyId = " & CompanyId.ToString
                Query = Query & " AND DateFinished IS NULL"

                cm.CommandText = Query
                cm.ExecuteNonQuery()
            End If


            'Insert WorkOrder 
            FormatToSQL(Comments)
            ' The values appended below must follow this column order exactly. Enum values are
            ' written as their integer codes.
            Query = "INSERT INTO tblWorkOrders (WorkOrderId, CompanyId, EmployeeId, Employee, DateAssigned, LineId, PaymentTypeId, Payment, TaskId, AdditionalTasks, Length, WorkGroupId, WorkGroupLeaderId, WorkGroupLeaderName, Boxes, CreatedBy, Comments, SubTaskId) VALUES "
            Query = Query & "(" & WorkOrderId.ToString & "," & CompanyId.ToString & ","
            Query = Query & EmployeeId.ToString & "," & Employee & "," & DateAssigned & "," & LineId.ToString & ","
            Query = Query & CType(PaymentType, Integer).ToString & ","
            ' Payment uses the invariant culture so 12.5 is written as 12.5; a comma decimal would
            ' add an extra value to the list.
            Query = Query & Payment.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & CType(TaskId, Integer).ToString & ","
            Query = Query & AdditionalTasks & "," & Length & ","
            If IsWorkGroup = False Then
                ' Individual orders leave WorkGroupId, WorkGroupLeaderId and WorkGroupLeaderName
                ' NULL.
                Query = Query & "NULL, NULL, NULL"
            Else

                ' A missing group row (Nothing) and a group without a leader (DBNull) both produce
                ' the SQL literal NULL for the leader id.
                cm.CommandText = "SELECT GroupLeaderId FROM tblProductionGroups WHERE GroupId = " & EmployeeId.ToString
                obj = cm.ExecuteScalar
                If obj Is Nothing Then
                    LeaderId = "NULL"
                ElseIf obj Is DBNull.Value Then
                    LeaderId = "NULL"
                Else
                    LeaderId = CType(obj, Integer).ToString
                End If

                ' The leader name is first and last name trimmed and joined by a space. Quotes are
                ' doubled before wrapping, so ab'c becomes 'ab''c'. A missing group or employee
                ' gives NULL.
                cm.CommandText = "SELECT RTRIM(FirstName) + ' ' + RTRIM(LastName) FROM tblEmployees WHERE EmployeeId = (SELECT GroupLeaderId FROM tblProductionGroups WHERE GroupId = " & EmployeeId.ToString & ")"
                obj = cm.ExecuteScalar
                If obj Is Nothing Then
                    Leader = "NULL"
                ElseIf obj Is DBNull.Value Then
                    Leader = "NULL"
                Else
                    Leader = "'" & CType(obj, String).Trim.Replace("'", "''") & "'"
                End If


                ' In group mode the group id fills both EmployeeId and WorkGroupId, which is how
                ' the closing UPDATE above finds the group's order.
                Query = Query & EmployeeId.ToString
                Query = Query & "," & LeaderId
                Query = Query & "," & Leader
            End If
            ' The Boxes column is always written as 0. The Boxes parameter only controls how many
            ' inventory rows are created below.
            Query = Query & ",0"

            ' CreatedBy and SubTaskId are converted by FormatSQLString here, whereas Comments was
            ' prepared by FormatToSQL above.
            Query = Query & "," & FormatSQLString(CreatedBy)
            Query = Query & "," & Comments
            Query = Query & "," & FormatSQLString(SubTaskId)
            Query = Query & ")"
            cm.CommandText = Query
            cm.ExecuteNonQuery()


            ' UPCType is stored on the order line rather than on the work order, so it applies to
            ' the whole line.
            Query = "UPDATE tblOrderLines SET UPCType = " & UPCType.ToString
            Query = Query & " WHERE LineId = " & LineId.ToString

            cm.CommandText = Query
            cm.ExecuteNonQuery()


            'Si se esta usando UPC escanear cajas
            If PrintMode = JalriNo.Enums.LabelPrintingMode.BoxUPC Then
                ' BoxUPC mode inserts Boxes rows with no CustomerId. A Boxes value of 0 or less
                ' inserts nothing.
                BoxesCount = Boxes
                For x As Integer = 1 To BoxesCount
                    Query = "INSERT INTO tblFinalProductInventory (BoxId, CompanyId, WorkOrderId, LineId, Status) VALUES "
                    Query = Query & "(" & BoxId.ToString & "," & CompanyId.ToString & ","
                    Query = Query & WorkOrderId.ToString & "," & LineId.ToString & ","
                    Try
                        ' Status receives DefaultStorageZone from the production settings. If the
                        ' value is DBNull, or reading it throws (for example when dr1 is Nothing
                        ' or lacks the column), -1 is written instead.
                        Query = Query & IIf(dr1("DefaultStorageZone") IsNot DBNull.Value, dr1("DefaultStorageZone").ToString, "-1")
                    Catch ex As Exception
                        Query = Query & "-1"
                    End Try
                    Query = Query & ")"
                    cm.CommandText = Query
                    cm.ExecuteNonQuery()
                    BoxId = BoxId + 1
                Next
            ElseIf PrintMode = JalriNo.Enums.LabelPrintingMode.CustomerId Then
                ' CustomerId mode picks a customer for each box. Each INSERT runs on the same
                ' connection and transaction, so the next SELECT already counts it. The count
                ' covers every box of that line and customer, whatever work order created it.
                ' Example: customer 7 needs 2, customer 9 needs 1, and Boxes = 4 with none
                ' existing; the boxes get 7, 7, 9 and then NULL.
                BoxesCount = Boxes
                Dim Key As Integer
                For x As Integer = 1 To BoxesCount

                    Query = " SELECT TOP 1 CustomerId "
                    Query = Query & " FROM tblOrderLinesAndCustomers WHERE LineId = " & LineId.ToString

                    'this sum is for only select the specific customers that need boxes yet for this particular workorder:
                    Query = Query & " AND (Boxes - ISNULL((SELECT COUNT(BoxId) FROM tblFinalProductInventory "
                    Query = Query & "                      WHERE (LineId = tblOrderLinesAndCustomers.LineId) "
                    Query = Query & "                      AND CustomerId = tblOrderLinesAndCustomers.CustomerId),0)) > 0 "

                    Query = Query & " ORDER BY CustomerId ASC"
                    cm.CommandText = Query
                    ' When no customer still needs boxes, ExecuteScalar returns Nothing and Key
                    ' becomes -1, so the box is written with a NULL CustomerId. A DBNull result
                    ' is treated the same way.
                    obj = cm.ExecuteScalar
                    Key = If(obj Is Nothing OrElse obj Is DBNull.Value, -1, CType(obj, Integer))

                    Query = "INSERT INTO tblFinalProductInventory (BoxId, CompanyId, WorkOrderId, LineId, CustomerId, Status) VALUES "
                    Query = Query & "(" & BoxId.ToString & "," & CompanyId.ToString & ","
                    Query = Query & WorkOrderId.ToString & "," & LineId.ToString & ","
                    If Key >= 0 Then
                        Query = Query & Key.ToString & ","
                    Else
                        Query = Query & "NULL" & ","
                    End If
                    Try
                        Query = Query & IIf(dr1("DefaultStorageZone") IsNot DBNull.Value, dr1("DefaultStorageZone").ToString, "-1")
                    Catch ex As Exception
                        Query = Query & "-1"
                    End Try

                    Query = Query & ")"
                    cm.CommandText = Query
                    cm.ExecuteNonQuery()
                    BoxId = BoxId + 1
                Next
            End If

            'Amarrar el work order al grupo de trabajo ******************************************************
            If IsWorkGroup = True Then
                ' Each member loaded into dt gets one tblProductionWork row linked to the group
                ' and to this work order. For PieceWork the member's Salary in the in-memory row
                ' is replaced by Payment. Otherwise the member's own Salary is written, formatted
                ' with the invariant culture.
                For Each drGroup In dt.Rows
                    If PaymentType = PaymentTypes.PieceWork Then
                        drGroup("Salary") = Payment
                    End If
                    Query = "INSERT INTO tblProductionWork (CompanyId, EmployeeId, Employee, DateAssigned, Payment, WorkGroupId, WorkGroup, WorkOrderId) VALUES "
                    ' EmployeeId is never DBNull here because the member query excluded NULL
                    ' EmployeeId rows.
                    Query = Query & "(" & CompanyId.ToString & "," & CStr(drGroup("EmployeeId"))
                    ' Employee and group names have quotes doubled and are wrapped in quotes. The
                    ' group name is also trimmed.
                    Query = Query & ",'" & drGroup("Employee").ToString.Replace("'", "''") & "'," & DateAssigned & "," & System.Convert.ToString(drGroup("Salary"), System.Globalization.CultureInfo.InvariantCulture)
                    Query = Query & "," & EmployeeId.ToString & ",'" & CType(drGroup("Group"), String).Trim.Replace("'", "''") & "'"
                    Query = Query & "," & WorkOrderId.ToString
                    Query = Query & ")"

                    cm.CommandText = Query
                    cm.ExecuteNonQuery()

                Next
            End If

            'commit all the information
            trans.Commit()
            UPCMode = True
        Catch ex As Exception
            ' On any failure the whole transaction is undone and the exception goes back to the
            ' caller. The ids already taken from GetNextID are not returned.
            If trans IsNot Nothing Then trans.Rollback()
            Throw ex
        Finally
            ' The connection, transaction and command are released whether the method commits or
            ' throws.
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try

    End Sub

#Region "Completar el calculo del pago del production"
    ''' <summary>
    ''' Actualiza la informacion de pago y duracion de los works orders.
    ''' </summary>
    ''' <param name="CompanyId">Numero de la compania. </param>
    ''' <param name="WorkId">Numero unico del pago. </param> 
    ''' <param name="StartDate">Fecha de comienzo. </param>
    ''' <param name="FinishDate">Fecha de terminal. </param>
    ''' <param name="Payment">Pago realizado. </param>
    ''' <param name="WorkType">Tipo de trabajo: SupportWork, WorkGroupOrder, IndividualOrder. </param> 
    ''' <returns>Si se ejecuto correctamente. </returns>    
    Public Function UpdateProductionWork(ByVal CompanyId As Integer, ByVal WorkId As Integer, ByVal StartDate As String, ByVal FinishDate As String, ByVal Payment As Single, ByVal WorkType As String) As Boolean
        ' Updates rows according to WorkType. Any failure is caught, rolled back and reported as
        ' False; nothing is rethrown.
        Dim Query As String
        Dim cnn As New SqlConnection(Me.ConnString)
        Dim cmm As New SqlCommand
        Dim trans As SqlTransaction
        Try
            cnn.Open()
            trans = cnn.BeginTransaction
            cmm.Connection = cnn
            cmm.CommandType = CommandType.Text
            cmm.Transaction = trans

            ' WorkType is compared exactly and case-sensitively. Any other value, such as
            ' "supportwork", runs no update but still commits and returns True. For SupportWork,
            ' WorkId is a tblProductionWork WorkId.
            If WorkType = "SupportWork" Then

                Query = "UPDATE tblProductionWork SET"
                ' Dates are written as quoted strings with quotes doubled. How they are parsed is
                ' left to SQL Server's conversion of the text.
                Query = Query & " DateAssigned = '" & Replace(StartDate, "'", "''") & "'"
                Query = Query & " , DateFinished = '" & Replace(FinishDate, "'", "''") & "'"
                Query = Query & " , Payment = " & Payment.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Query = Query & " WHERE CompanyId = " & CompanyId.ToString
                Query = Query & " AND WorkId = " & WorkId.ToString

                cmm.CommandText = Query
                cmm.ExecuteNonQuery()

            ElseIf WorkType = "IndividualOrder" Then

                ' For IndividualOrder, WorkId is treated as a WorkOrderId in tblWorkOrders.
                Query = "UPDATE tblWorkOrders SET"
                Query = Query & " DateAssigned = '" & Replace(StartDate, "'", "''") & "'"
                Query = Query & " , DateFinished = '" & Replace(FinishDate, "'", "''") & "'"
                Query = Query & " , Payment = " & Payment.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Query = Query & " WHERE CompanyId = " & CompanyId.ToString
                Query = Query & " AND WorkOrderId = " & WorkId.ToString

                cmm.CommandText = Query
                cmm.ExecuteNonQuery()

            ElseIf WorkType = "WorkGroupOrder" Then
                'Actualizar el tblProduction
                Query = "UPDATE tblProductionWork SET"
                ' For WorkGroupOrder, WorkId is a member row in tblProductionWork. That row is
                ' updated first, then its parent work order gets the same dates and payment.
                Query = Query & " DateAssigned = '" & Replace(StartDate, "'", "''") & "'"
                Query = Query & " , DateFinished = '" & Replace(FinishDate, "'", "''") & "'"
                Query = Query & " , Payment = " & Payment.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Query = Query & " WHERE CompanyId = " & CompanyId.ToString
                Query = Query & " AND WorkId = " & WorkId.ToString

                cmm.CommandText = Query
                cmm.ExecuteNonQuery()

                'Actualizar el work order
                Query = "UPDATE tblWorkOrders SET"
                Query = Query & " DateAssigned = '" & Replace(StartDate, "'", "''") & "'"
                Query = Query & " , DateFinished = '" & Replace(FinishDate, "'", "''") & "'"
                Query = Query & " , Payment = " & Payment.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Query = Query & " WHERE CompanyId = " & CompanyId.ToString
                ' The subquery finds the parent order through the member row. If WorkId has no
                ' tblProductionWork row, the subquery yields NULL, no work order matches, and the
                ' call still returns True.
                Query = Query & " AND WorkOrderId = (SELECT WorkOrderId FROM tblProductionWork WHERE WorkId = " & WorkId.ToString & ")"

                cmm.CommandText = Query
                cmm.ExecuteNonQuery()

            End If

            trans.Commit()
            UpdateProductionWork = True
        Catch
            If trans IsNot Nothing Then trans.Rollback()
            UpdateProductionWork = False
        End Try
        ' This cleanup sits after the Try block rather than in a Finally, and it runs in both
        ' outcomes because the Catch does not rethrow.
        cnn.Close()
        If trans IsNot Nothing Then trans.Dispose()
        cmm.Dispose()
        cnn.Dispose()
    End Function
#End Region

    ''' <summary>
    ''' Obtiene el work order segun su id.
    ''' </summary>
    ''' <param name="CompanyId">Numero de la compania. </param>
    ''' <param name="WorkOrderId">Numero unico del work order. </param>   
    Public Function GetWorkOrder(ByVal CompanyId As Integer, ByVal WorkOrderId As Integer) As DataTable
        ' Inner joins require the order line, order, customer and carrier to exist, so a work
        ' order missing any of them returns an empty table. Recipe and combo are outer joins. Text
        ' fields for UPC, pull date and retail price fall back to '-'.
        Dim Query As String

        Query = "SELECT     tblWorkOrders.WorkOrderId, tblWorkOrders.CompanyId, tblWorkOrders.EmployeeId, tblWorkOrders.Employee, tblWorkOrders.DateAssigned, "
        Query = Query & "       tblWorkOrders.LineId, tblWorkOrders.PaymentTypeId, tblWorkOrders.Payment, tblWorkOrders.TaskId, tblWorkOrders.AdditionalTasks, "
        Query = Query & "       tblWorkOrders.WorkGroupId, tblWorkOrders.Length, tblWorkOrders.DateFinished, tblWorkOrders.Boxes, tblOrders.OrderId, tblOrders.InvoiceId, "
        Query = Query & "       ISNULL(tblOrderLines.UPCBox, '-') AS UPCBox, ISNULL(tblOrderLines.PullDateBox, '-') AS PullDateBox, ISNULL(tblOrderLines.RetailPriceBox, '-') "
        Query = Query & "       AS RetailPriceBox, tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate, tblOrders.CarrierId, qryCustomers.Name AS Customer, "
        Query = Query & "       ISNULL(qryCustomers.Address, '') AS Address, ISNULL(qryCustomers.City, '') AS City, ISNULL(qryCustomers.State, '') AS State, "
        Query = Query & "       ISNULL(qryCustomers.ZipCode, '') AS ZipCode, tblCarriers.ShortName AS Carrier, tblOrderLines.ProductId, tblOrderLines.RecipeId, "
        Query = Query & "       tblOrderLines.Name, tblOrderLines.BoxCode, tblOrderLines.Slot, ISNULL(tblOrderLines.UPCName, '-') AS UPCName, ISNULL(tblOrderLines.UPC, '-') "
        Query = Query & "       AS UPC, ISNULL(tblOrderLines.PullDate, '-') AS PullDate, ISNULL(tblOrderLines.RetailPrice, '-') AS RetailPrice, tblOrderLines.Boxes AS LineBoxes, "
        Query = Query & "       tblOrderLines.Pack, tblOrderLines.UPCType, tblOrderLines.BoxesAssigned, tblOrderLines.IsCombo, tblWorkOrders.Comments, "
        Query = Query & "       tblOrderLines.VendorCode, tblOrderLines.ExternalSequenceNumber, tblOrderLines.OriginalRecipeId, tblOrderLines.OriginalRecipeIsCombo,"
        ' This scalar subquery needs at most one qryAllProducts row per Code. When no row matches,
        ' OriginalProductId is NULL.
        Query = Query & "           (SELECT     ProductTypeId"
        Query = Query & " FROM          qryAllProducts"
        Query = Query & "                    WHERE      (Code = tblOrderLines.OriginalRecipeId)) AS OriginalProductId, tblOrderLines.Comments AS OrderLineComments, tblOrderLines.Bunches, "
        Query = Query & "             tblOrderLines.VendorCode AS Expr1, tblOrderLines.FoodCode, "
        ' IntegrationCode comes from the recipe when IsCombo is 0 and from the combo when it is 1.
        ' Any other value yields NULL.
        Query = Query & "           CASE dbo.tblOrderLines.IsCombo WHEN 0 THEN dbo.tblRecipes.IntegrationCode WHEN 1 THEN dbo.tblCombos.IntegrationCode END AS IntegrationCode,"
        Query = Query & "            tblCombos.ComboId, tblRecipes.RecipeId AS Expr2"
        Query = Query & " FROM         tblWorkOrders INNER JOIN"
        Query = Query & "            tblOrderLines ON tblWorkOrders.LineId = tblOrderLines.LineId INNER JOIN"
        Query = Query & "            tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN"
        Query = Query & "            qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId INNER JOIN"
        Query = Query & "            tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId LEFT OUTER JOIN"
        Query = Query & "            tblRecipes ON tblOrderLines.RecipeId = tblRecipes.RecipeId LEFT OUTER JOIN"
        Query = Query & "            tblCombos ON tblOrderLines.RecipeId = tblCombos.ComboId"

        Query = Query & " WHERE tblWorkOrders.WorkOrderId = " & WorkOrderId.ToString
        Query = Query & " AND tblWorkOrders.CompanyId = " & CompanyId.ToString

        Return GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Obtiene los distintos Work orders de una misma linea de pedido.
    ''' </summary>
    ''' <param name="LineId">Numero del la linea del pedido. </param>
    Public Function GetWorkOrders(ByVal LineId As Integer) As DataTable
        ' The inner join to tblFinalProductInventory drops work orders that have no boxes. Boxes
        ' counts all of the work order's boxes within its company. BoxesAssigned counts only those
        ' on this LineId. Example: a work order with 5 boxes, 3 on this line, gives Boxes 5 and
        ' BoxesAssigned 3.
        Dim Query As String

        Query = "SELECT tblWorkOrders.WorkOrderId, tblWorkOrders.LineId, tblWorkOrders.Employee, tblWorkOrders.DateAssigned, tblWorkOrders.AssignedBy, COUNT(tblFinalProductInventory.BoxId) AS Boxes, "
        Query = Query & " ISNULL((SELECT COUNT(BoxId) FROM tblFinalProductInventory AS Inventory WHERE Inventory.WorkOrderId = tblWorkOrders.WorkOrderId AND Inventory.LineId = " & LineId.ToString & "), 0) AS BoxesAssigned "
        Query = Query & " FROM tblWorkOrders INNER JOIN"
        Query = Query & " tblFinalProductInventory ON tblWorkOrders.CompanyId = tblFinalProductInventory.CompanyId AND"
        Query = Query & " tblWorkOrders.WorkOrderId = tblFinalProductInventory.WorkOrderId"
        Query = Query & " WHERE tblWorkOrders.LineId = " & LineId.ToString
        Query = Query & " GROUP BY tblWorkOrders.WorkOrderId, tblWorkOrders.LineId, tblWorkOrders.Employee, tblWorkOrders.DateAssigned, tblWorkOrders.AssignedBy"
        Query = Query & " ORDER BY tblWorkOrders.WorkOrderId"

        Return GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Obtiene los distintos Work orders de una misma linea de pedido.
    ''' </summary>
    ''' <param name="LineId">Numero del la linea del pedido. </param>
    ''' <param name="SortBy">Campo por el cual se va ordenar la consulta. </param>
    ''' <param name="SortMode">Modo de ordenamiento de la consulta. </param>
    Public Function GetWorkOrders(ByVal LineId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' This overload returns the same data as the other one, but it selects CreatedBy instead
        ' of AssignedBy and lets the caller choose the ORDER BY.
        Dim Query As String

        ' SortBy may contain only word characters, dots, square brackets, commas and spaces.
        ' "tblWorkOrders.Employee, DateAssigned" is kept, while "Employee;x" falls back to
        ' WorkOrderId. SortMode keeps only ASC, DESC or blank.
        If SortBy IsNot Nothing AndAlso Not Regex.IsMatch(SortBy, "^[\w\.\[\], ]*$") Then
            SortBy = "tblWorkOrders.WorkOrderId"
        End If
        If SortMode IsNot Nothing AndAlso Not Regex.IsMatch(SortMode, "^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then
            SortMode = ""
        End If

        Query = "SELECT tblWorkOrders.WorkOrderId, tblWorkOrders.LineId, tblWorkOrders.Employee, tblWorkOrders.DateAssigned, tblWorkOrders.CreatedBy, COUNT(tblFinalProductInventory.BoxId) AS Boxes, "
        Query = Query & " ISNULL((SELECT COUNT(BoxId) FROM tblFinalProductInventory AS Inventory WHERE Inventory.WorkOrderId = tblWorkOrders.WorkOrderId AND Inventory.LineId = " & LineId.ToString & "), 0) AS BoxesAssigned "
        Query = Query & " FROM tblWorkOrders INNER JOIN"
        Query = Query & " tblFinalProductInventory ON tblWorkOrders.CompanyId = tblFinalProductInventory.CompanyId AND"
        Query = Query & " tblWorkOrders.WorkOrderId = tblFinalProductInventory.WorkOrderId"
        Query = Query & " WHERE tblWorkOrders.LineId = " & LineId.ToString
        Query = Query & " GROUP BY tblWorkOrders.WorkOrderId, tblWorkOrders.LineId, tblWorkOrders.Employee, tblWorkOrders.DateAssigned, tblWorkOrders.CreatedBy "
        Query = Query & " ORDER BY " & SortBy & " " & SortMode

        Return GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Obtiene las cajas de una Work order.
    ''' </summary>
    ''' <param name="WorkOrderId">Numero del Work Order. </param>
    Public Function GetWorkOrderBoxes(ByVal WorkOrderId As Integer) As DataTable
        ' Boxes are filtered by WorkOrderId only and returned in BoxId order. A work order without
        ' boxes gives an empty table.
        Dim Query As String

        Query = "SELECT * FROM tblFinalProductInventory WHERE WorkOrderId = " & WorkOrderId.ToString
        Query = Query & " ORDER BY BoxId"

        Return GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Elimina BoxIds de un work order.
    ''' </summary>
    ''' <param name="CompanyId">Numero de la compania. </param>
    ''' <param name="WorkOrderId">Numero del Work Order. </param>
    ''' <param name="LineId">Numero de la linea. Se usa para hacer los chekeos necesarios dentro de la base de datos.</param>
    ''' <param name="BoxIds">Cadena con las Cajas a eliminar separadas por coma. </param>
    Public Function DeleteWorkOrderBoxes(ByVal CompanyId As Integer, ByVal WorkOrderId As Integer, ByVal LineId As Integer, ByVal BoxIds As String) As Boolean
        ' BoxIds must be digits, whitespace and commas, such as "12, 13,14". Anything else returns
        ' False without touching the database. An empty string passes this check, but SQL Server
        ' rejects the resulting IN (), so the call also returns False.
        If BoxIds IsNot Nothing AndAlso Not Regex.IsMatch(BoxIds, "^[\d\s,]*$") Then
            Return False
        End If

        Dim Query As String
        Dim cn As New SqlConnection(Me.ConnString)
        Dim cm As New SqlCommand
        Dim trans As SqlTransaction

        Try
            cn.Open()
            trans = cn.BeginTransaction
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = trans

            ' The delete is limited to this company and work order, so listed ids that belong to
            ' other work orders are not removed. True is returned even when no row matched.
            Query = "DELETE FROM tblFinalProductInventory WHERE CompanyId = " & CompanyId.ToString
            Query = Query & " AND WorkOrderId = " & WorkOrderId.ToString
            Query = Query & " AND BoxId IN (" & BoxIds & ")"

            cm.CommandText = Query
            cm.ExecuteNonQuery()

            trans.Commit()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

#Region "Printer API WinSpool.drv"
    ' Send Text To Printer
    Private Function PrintLabels(ByVal PrinterName As String, ByVal Text As String) As Boolean
        ' Sends Text to the named printer as a single raw document. OpenPrinter returning 0 gives
        ' False. After that, the results of the document, page and write calls are not checked, so
        ' True means only that the printer opened and no exception was raised.
        Try
            Dim lngHandle As Integer, hPrinter As IntPtr
            lngHandle = OpenPrinter(PrinterName, hPrinter, 0)
            If lngHandle = 0 Then
                Return False
            End If

            Dim lngReturn As Integer
            Dim lngBytesWritten As Integer
            ' Start Capturing Bytes
            Dim Doc As New DOC_INFO_1
            ' The document uses DOC_INFO level 1 with a fixed name. No output file or data type is
            ' set.
            Doc.pDocName = "MyDoc"
            Doc.pOutputFile = Nothing
            Doc.pDatatype = Nothing
            lngReturn = StartDocPrinter(hPrinter, 1, Doc)
            StartPagePrinter(hPrinter)
            WritePrinter(hPrinter, Text, Len(Text), lngBytesWritten)
            EndPagePrinter(hPrinter)
            EndDocPrinter(hPrinter)
            ClosePrinter(hPrinter)
            Return True
        Catch
            Return False
        End Try

    End Function


#End Region

End Class

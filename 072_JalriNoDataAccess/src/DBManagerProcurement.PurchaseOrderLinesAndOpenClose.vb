' Reads purchase order lines from SQL Server into business entities, and reopens, closes and
' checks the state of flower purchase orders. The four reader methods each open their own
' connection, build the SQL text, map rows through a Load mapper and close the reader, connection
' and command in Finally. GetHardgoodPurchaseOrder combines the base order with the lines from
' GetHardgoodPurchaseOrderLines. GetPurchaseOrderLines renames each table's order key to
' PurchaseOrderId so that LoadPurchaseOrderLine can map flower, product and hardgood rows alike.
' OpenFlowerPurchaseOrder calls HasPayment and IsFlowerOrderAudited as guards before its
' transaction, while CloseFlowerPurchaseOrder hands its work to data managers created by type name
' at run time.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Tools
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports GalviNor.Core
Imports GalviNor.Azure

Public Partial Class DBManagerProcurement : Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region " Purchase Orders "

#Region " Purchase Order Lines "

#Region " Flower Purchase Order Lines "

    ''' <summary>
    ''' Returns the mapped product line for POLineId, or Nothing when no row matches or the query or
    ''' mapping throws. The CustomerOwnerId subquery adds the owning company of the line's customer
    ''' to the row. If several rows matched, the loop would keep only the last one mapped.
    ''' </summary>
    Public Function GetProductPurchaseOrderLine(ByVal POLineId As Integer) As ProductPurchaseOrderLine
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim sql As String
        Dim dr As SqlDataReader
        Dim line As ProductPurchaseOrderLine

        sql = "SELECT *, CustomerOwnerId =(SELECT OwnerCompanyId FROM tblCustomers WHERE tblCustomers.CustomerID = tblProductOrderLines.CustomerId) "
        sql &= " FROM tblProductOrderLines WHERE POLineId = " & POLineId.ToString & " ORDER BY POLineId ASC "

        ' Opening happens outside the Try, so a connection failure is not caught here and reaches
        ' the caller as an exception.
        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = sql

        Try
            dr = cmd.ExecuteReader
            While dr.Read()
                line = LoadProductPOLine(dr)
            End While
        Catch ex As Exception
            line = Nothing
        Finally
            ' dr is still Nothing when ExecuteReader itself threw, which is why it is tested
            ' before closing.
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return line
    End Function

#End Region

#Region " Hardgood Purchase Order Lines "

    ''' <summary>
    ''' Builds a HardgoodPurchaseOrder from the base order record fetched with POTypes.Hardgoods and
    ''' then attaches its lines.
    ''' </summary>
    Public Function GetHardgoodPurchaseOrder(ByVal PurchaseOrderId As Integer) As HardgoodPurchaseOrder
        Dim po As New HardgoodPurchaseOrder
        'Get the thin purchase order from the general Hardgood and assign to the lines the hardgoods
        Dim po_ As PurchaseOrder = GetPurchaseOrder(PurchaseOrderId, POTypes.Hardgoods)
        FillFromThinObject(po_, po)
        ' Lines are looked up by po.Id as it stands after FillFromThinObject, not directly by the
        ' PurchaseOrderId argument, so this step must follow the copy.
        po.Lines = GetHardgoodPurchaseOrderLines(po.Id)

        Return po

    End Function

    ''' <summary>
    ''' Maps one tblHardgoodOrderLines row, so the reader must already be positioned on a row by
    ''' Read.
    ''' </summary>
    Private Function LoadHardgoodPOLine(ByVal DataReader As IDataReader) As HardgoodPurchaseOrderLine
        Dim line As New HardgoodPurchaseOrderLine

        line.Id = Cast(DataReader.Item("POLineId"), TypeCode.Int32, False)
        line.PurchaseOrderId = Cast(DataReader.Item("HardgoodOrderId"), TypeCode.Int32, False)
        line.Hardgood.Id = Cast(DataReader.Item("HardgoodId"), TypeCode.Int32, False)
        ' Type and Name go through CStr rather than Cast, so a NULL in either column makes CStr
        ' throw on DBNull and the mapping fails.
        line.Hardgood.HardgoodType.Name = CStr(DataReader.Item("Type")).Trim
        line.Hardgood.Name = CStr(DataReader.Item("Name")).Trim
        line.Boxes = Cast(DataReader.Item("Boxes"), TypeCode.Int32, False)
        line.Pack = Cast(DataReader.Item("Pack"), TypeCode.Int32, False)
        line.Cost = Cast(DataReader.Item("Cost"), TypeCode.Double, False)
        line.LabelsPrinted = Cast(DataReader.Item("LabelsPrinted"), TypeCode.Int32, False)
        line.DateLabelsPrinted = Cast(DataReader.Item("DateLabelsPrinted"), TypeCode.DateTime, False)
        line.OrderId = Cast(DataReader.Item("OrderId"), TypeCode.Int32, False)
        line.VendorCode = Cast(DataReader.Item("VendorCode"), TypeCode.String, False)
        line.CustomerId = Cast(DataReader.Item("CustomerId"), TypeCode.Int32, False)
        line.RelatedLineId = Cast(DataReader.Item("RelatedLineId"), TypeCode.Int32, False)

        Return line

    End Function

    ''' <summary>
    ''' Returns an empty list when the order has no lines. A failed read is passed to the caller.
    ''' </summary>
    Function GetHardgoodPurchaseOrderLines(ByVal OrderId As Integer) As List(Of HardgoodPurchaseOrderLine)

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim sql As String
        Dim dr As SqlDataReader
        Dim lst As New List(Of HardgoodPurchaseOrderLine)
        Dim line As HardgoodPurchaseOrderLine

        ' There is no ORDER BY, so lines come back in whatever order the server returns them.
        sql = "SELECT * FROM tblHardgoodOrderLines WHERE HardgoodOrderId = " & OrderId.ToString

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = sql

        Try
            dr = cmd.ExecuteReader
            ' Each row becomes a separate line object appended in read order. With zero rows the
            ' loop never runs and the list stays empty.
            While dr.Read()
                line = New HardgoodPurchaseOrderLine
                line = LoadHardgoodPOLine(dr)
                lst.Add(line)
            End While
        Catch ex As Exception
            Throw
        Finally
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return lst

    End Function

    ''' <summary>
    ''' Returns the hardgood line with the given POLineId, or Nothing when no row matches or the
    ''' read throws. With several matches the last row read wins.
    ''' </summary>
    Function GetHardgoodPurchaseOrderLine(ByVal POlineId As Integer) As HardgoodPurchaseOrderLine

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim sql As String
        Dim dr As SqlDataReader
        Dim line As HardgoodPurchaseOrderLine

        sql = "SELECT * FROM tblHardgoodOrderLines WHERE POLineId = " & POlineId.ToString

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = sql

        Try
            dr = cmd.ExecuteReader
            While dr.Read()
                line = New HardgoodPurchaseOrderLine
                line = LoadHardgoodPOLine(dr)
            End While
        Catch ex As Exception
            line = Nothing
        Finally
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return line

    End Function

#End Region


#Region " Common Purchase Order Lines "

    ''' <summary>
    ''' Loads the lines of one purchase order as generic PurchaseOrderLine objects, picking the
    ''' lines table from POType. The AS PurchaseOrderId alias gives every branch the same column
    ''' name, which LoadPurchaseOrderLine reads. Example: POType Hardgoods with PurchaseOrderId 15
    ''' reads the tblHardgoodOrderLines rows whose HardgoodOrderId is 15.
    ''' </summary>
    Function GetPurchaseOrderLines(ByVal PurchaseOrderId As Integer,
                                   ByVal POType As POTypes) As List(Of PurchaseOrderLine)

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader
        Dim sql As String
        Dim lst As New List(Of PurchaseOrderLine)

        ' Any other POType leaves sql unset, so ExecuteReader fails and the error is passed on.
        Select Case POType
            Case JalriNo.Enums.POTypes.Flowers
                sql = "SELECT FlowerOrderId AS PurchaseOrderId, tblFlowerOrderLines.*, CustomerOwnerId =(SELECT OwnerCompanyId FROM tblCustomers WHERE tblCustomers.CustomerId = tblFlowerOrderLines.CustomerId) "
                sql &= "FROM tblFlowerOrderLines WHERE FlowerOrderId = " & PurchaseOrderId.ToString
            Case JalriNo.Enums.POTypes.Products
                ' Product lines are also keyed by the FlowerOrderId column, so this branch filters
                ' the same way as the flower branch.
                sql = "SELECT FlowerOrderId AS PurchaseOrderId, tblProductOrderLines.*, CustomerOwnerId =(SELECT OwnerCompanyId FROM tblCustomers WHERE tblCustomers.CustomerId = tblProductOrderLines.CustomerId) "
                sql &= " FROM tblProductOrderLines WHERE FlowerOrderId = " & PurchaseOrderId.ToString
            Case JalriNo.Enums.POTypes.Hardgoods
                sql = "SELECT HardgoodOrderId AS PurchaseOrderId, * FROM tblHardgoodOrderLines WHERE HardgoodOrderId = " & PurchaseOrderId.ToString
        End Select

        cn.Open()
        cmd.Connection = cn
        cmd.CommandType = System.Data.CommandType.Text
        cmd.CommandText = sql

        Try
            dr = cmd.ExecuteReader
            While dr.Read()
                lst.Add(LoadPurchaseOrderLine(dr))
            End While
        Catch ex As Exception
            ' Throw without an argument rethrows the original exception, and the Finally block
            ' still closes the reader and connection.
            Throw
        Finally
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return lst

    End Function

#End Region

#End Region

#End Region

    ''' <summary>
    ''' Maps a row from any of the three GetPurchaseOrderLines queries. Boxes, Pack and Cost use
    ''' CInt and CDbl directly, so a NULL in any of those columns makes the whole mapping throw.
    ''' </summary>
    Private Function LoadPurchaseOrderLine(ByVal DataReader As IDataReader) As PurchaseOrderLine
        Dim line As New PurchaseOrderLine

        line.Id = Cast(DataReader.Item("POLineId"), TypeCode.Int32, False)
        line.PurchaseOrderId = Cast(DataReader.Item("PurchaseOrderId"), TypeCode.Int32, False)
        line.BoxCode = DataReader.Item("BoxCode").ToString.Trim
        line.Boxes = CInt(DataReader.Item("Boxes"))
        line.Pack = CInt(DataReader.Item("Pack"))
        ' If reading either CostUnit or CostPerUnit throws, both are reset to 0 together. A valid
        ' CostUnit is therefore also dropped when only CostPerUnit fails.
        Try
            line.CostUnit = CInt(DataReader.Item("CostUnit"))
            line.CostPerUnit = CDbl(DataReader.Item("CostPerUnit"))
        Catch ex As Exception
            line.CostUnit = 0
            line.CostPerUnit = 0
        End Try
        line.Cost = CDbl(DataReader.Item("Cost"))
        line.LabelsPrinted = Cast(DataReader.Item("LabelsPrinted"), TypeCode.Int32, False)
        line.DateLabelsPrinted = Cast(DataReader.Item("DateLabelsPrinted"), TypeCode.DateTime, False)
        line.CustomerId = Cast(DataReader.Item("CustomerId"), TypeCode.Int32, False)
        line.CustomerOwnerId = Cast(DataReader.Item("CustomerOwnerId"), TypeCode.Int32, False)
        line.OrderId = Cast(DataReader.Item("OrderId"), TypeCode.Int32, False)
        line.ForeignOrderId = Cast(DataReader.Item("ForeignOrderId"), TypeCode.Int32, False)
        line.BoxesReceived = Cast(DataReader.Item("BoxesReceived"), TypeCode.Int32, False)
        line.BoxesInspected = Cast(DataReader.Item("BoxesInspected"), TypeCode.Int32, False)
        line.BoxesToInspect = Cast(DataReader.Item("BoxesToInspect"), TypeCode.Int32, False)
        line.BoxesTemperature = Cast(DataReader.Item("BoxesTemperature"), TypeCode.String, False)
        line.InspectedBy = Cast(DataReader.Item("InspectedBy"), TypeCode.String, False)
        line.DateInspected = Cast(DataReader.Item("DateInspected"), TypeCode.DateTime, False)
        line.RelatedLineId = Cast(DataReader.Item("RelatedLineId"), TypeCode.Int32, False)
        line.BoxesInTransit = Cast(DataReader.Item("BoxesInTransit"), TypeCode.Int32, False)

        ' Collects the column names of the current result set so that optional columns can be
        ' tested before they are read, because Item throws when given a name that is not there.
        Dim columns() As String = Enumerable.Range(0, DataReader.FieldCount).Select(Function(i) DataReader.GetName(i)).ToArray()

        ' Contains uses ordinal string comparison here, so the column must be named exactly
        ' Freight. A name with different casing counts as absent.
        If columns.Contains("Freight") Then
            If DataReader.Item("Freight") IsNot DBNull.Value Then
                line.Freight = Cast(DataReader.Item("Freight"), TypeCode.Double, False)
            Else
                line.Freight = Nothing
            End If
        Else
            line.Freight = Nothing
        End If

        ' When the standing order column is absent or its value cannot be cast, the line gets -1
        ' instead of the mapping failing.
        Try
            line.StandingOrderLineId = Cast(DataReader.Item("FlowerPurchaseStandingOrderLineId"), TypeCode.Int32, False)
        Catch ex As Exception
            line.StandingOrderLineId = -1
        End Try

        Return line
    End Function

    ''' <summary>
    ''' Reopens a flower purchase order by clearing DateClosed, logging the change and updating the
    ''' received flags, all in one transaction. Returns True after the commit and False after a
    ''' rollback.
    ''' </summary>
    Public Function OpenFlowerPurchaseOrder(ByVal FlowerPurchaseOrderId As Integer,
                                            ByVal UserGroupId As Integer,
                                            ByVal UserName As String) As Boolean
        Dim response As Boolean
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim sql As String
        Dim tr As SqlTransaction
        Dim uDB As New DBManagerUsers(ConnString, "")
        Dim stDB As New DBManagerSettings(ConnString)
        Dim InvDB As New DBManagerInventories(ConnString)
        'No se puede dar open a una orden que ya este seteada con el paid
        If HasPayment(FlowerPurchaseOrderId) Then
            ' The format pads the id to five digits, so 42 becomes 00042 in the message.
            Throw New Exception("The Flower Order " & FlowerPurchaseOrderId.ToString("#00000") & " cannot be opened because it was already paid.")
        End If

        ' Users whose group has special permissions skip the audit check. For everyone else,
        ' reopening is blocked only when the accounting setting PurchaseOrdersInvoiceMode is 1 and
        ' a line is already linked to an accounts payable line.
        If Not uDB.HasSpecialPermissions(UserGroupId) Then

            Dim invoiceMode As Integer = CInt(stDB.GetAccountingSettings(Nothing)("PurchaseOrdersInvoiceMode"))
            If invoiceMode = 1 AndAlso IsFlowerOrderAudited(FlowerPurchaseOrderId) Then
                Throw New Exception("The Flower Order " & FlowerPurchaseOrderId.ToString("#00000") & " cannot be opened because it was already audited.")
            End If
        End If

        Try
            'Dates
            cn.Open()
            ' tr stays Nothing if Open throws, which is why the rollback and dispose below test it
            ' first.
            tr = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = System.Data.CommandType.Text
            cmd.Transaction = tr

            sql = "UPDATE tblFlowerOrders SET DateClosed = NULL "
            sql = sql & " WHERE FlowerOrderId = " & FlowerPurchaseOrderId.ToString
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            'Log
            sql = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, "
            sql = sql + "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
            sql = sql + FlowerPurchaseOrderId.ToString & ","
            sql = sql + "@ChangedBy,"
            sql = sql + "'" & "Order Opened" & "',"
            sql = sql + "'" & "Received" & "',"
            sql = sql + "'" & "Opened" & "',"
            sql = sql + "NULL,"
            ' LogDate is computed on the server from GETUTCDATE by the database function, not from
            ' the application clock.
            sql = sql + "dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())"
            sql = sql & ")"
            cmd.CommandText = sql
            ' A Nothing UserName throws here. The catch then rolls back the DateClosed update and
            ' the method returns False.
            cmd.Parameters.AddWithValue("@ChangedBy", UserName.ToString)
            cmd.ExecuteNonQuery()
            ' Clearing the parameters stops @ChangedBy from being sent along with later commands
            ' run through the same cmd.
            cmd.Parameters.Clear()

            'Flag Purchase Orders
            InvDB.UpdateDateReveivedPurchaseOrders(cmd, FlowerPurchaseOrderId, UserName)

            tr.Commit()
            response = True
        Catch ex As Exception
            If tr IsNot Nothing Then tr.Rollback()
            response = False
        Finally
            cn.Close()
            If tr IsNot Nothing Then tr.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Closes a flower order through data manager classes loaded by assembly-qualified type name at
    ''' run time, each built with connectionString as its only constructor argument. The reference
    ''' number is updated only when ReceiveFlowerOrder reports success, and the outcome of that
    ''' second call does not affect the returned value.
    ''' </summary>
    Function CloseFlowerPurchaseOrder(ByVal OrderId As Integer,
                                      ByVal UserName As String,
                                      ByVal POType As POTypes,
                                      ByVal Reference As String,
                                      ByVal OldReference As String) As Boolean

        Dim args As String() = New String() {connectionString}
        Dim dataManager = New GalviNor.Core.Runtime.RuntimeObject("JalriNo.DataAccess.Datasets.DataManagerInventory,JalriNo.DataAccess.Datasets", args)
        Dim response As Boolean = dataManager.InvokeMethod("ReceiveFlowerOrder", New Object() {OrderId, UserName, POType})

        If response Then
            dataManager = New GalviNor.Core.Runtime.RuntimeObject("JalriNo.DataAccess.Datasets.DataManagerProcurement,JalriNo.DataAccess.Datasets", args)
            dataManager.InvokeMethod("UpdateReferenceNumber", New Object() {OrderId, Reference, OldReference, UserName})
        End If

        Return response

    End Function

    ''' <summary>
    ''' An order counts as audited when at least one of its lines already has an
    ''' AccountPayableLineId. Only flower and product orders are checked, and any other POType
    ''' yields False.
    ''' </summary>
    Public Function IsFlowerOrderAudited(ByVal FlowerOrderId As Integer) As Boolean

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim poType As POTypes
        Dim response As Boolean = False

        cn.Open()
        cmd.Connection = cn

        Try
            cmd.CommandText = "SELECT POType FROM tblFlowerOrders WHERE FlowerOrderId = " & FlowerOrderId.ToString
            ' When no order row exists, ExecuteScalar returns Nothing and CInt turns it into 0.
            poType = CInt(cmd.ExecuteScalar)

            If poType = POTypes.Flowers Then
                cmd.CommandText = "SELECT TOP 1 POLineId FROM tblFlowerOrderLines WHERE AccountPayableLineId IS NOT NULL AND FlowerOrderId = " & FlowerOrderId.ToString
                ' TOP 1 makes this an existence test: any matching line returns its id, and no
                ' match returns Nothing.
                If cmd.ExecuteScalar IsNot Nothing Then response = True

            ElseIf poType = POTypes.Products Then
                cmd.CommandText = "SELECT TOP 1 POLineId FROM tblProductOrderLines WHERE AccountPayableLineId IS NOT NULL AND FlowerOrderId = " & FlowerOrderId.ToString
                If cmd.ExecuteScalar IsNot Nothing Then response = True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
        End Try

        Return response

    End Function

    ''' <summary>
    ''' Reports whether the accounts payable record for this order shows a positive TotalPaid.
    ''' POType and POId are read from the order row first because the payables table is matched on
    ''' that pair. Example: a TotalPaid of 150 gives True, while 0 or no payables row gives False.
    ''' </summary>
    Public Function HasPayment(ByVal FlowerOrderId As Integer) As Boolean

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim pOId As Integer
        Dim pOType As POTypes
        Dim totalPaid As Object
        Dim response As Boolean = False

        cn.Open()
        cmd.Connection = cn

        Try
            cmd.CommandText = "SELECT POType FROM tblFlowerOrders WHERE FlowerOrderId = " & FlowerOrderId.ToString
            pOType = CInt(cmd.ExecuteScalar)

            cmd.CommandText = "SELECT POId FROM tblFlowerOrders WHERE FlowerOrderId = " & FlowerOrderId.ToString
            pOId = CInt(cmd.ExecuteScalar)

            cmd.CommandText = "SELECT TotalPaid FROM tblAccountsPayables WHERE POId =  " & pOId.ToString & " AND POType = " & CInt(pOType).ToString
            ' With no matching payables row, ExecuteScalar returns Nothing and the method keeps
            ' False. With several matching rows, the first row's value is used.
            totalPaid = cmd.ExecuteScalar
            If totalPaid IsNot Nothing AndAlso totalPaid > 0 Then
                response = True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
        End Try

        Return response

    End Function

End Class

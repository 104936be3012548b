' Provides procurement data operations on SQL Server. These remove purchase-order inventory items
' that have no box, resolve order and PO ids from order lines, load a shipment's vendors, check
' integration codes, and move production-planning rows to a new status. Each method builds its own
' SQL text and, unless a caller supplies a command, opens and disposes its own connection. The
' delete and status methods write inside one transaction, committing only after every statement
' succeeds and otherwise rolling back and rethrowing. Flower and product variants are chosen by
' comparing the PO type with POTypes.Flowers, so any other type uses the product tables.
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon

#Region "Source Changes"
    ''' <summary>
    ''' Removes each loose inventory item of one PO line together with its link row, and lowers the
    ''' line's BoxesInTransit by one per removed item, all in one transaction. Returns True after
    ''' commit; failures are rethrown after rollback rather than reported through the result. If no
    ''' item qualifies, an empty transaction is committed and True is returned.
    ''' </summary>
    Public Function DeletePurchaseOrderInventoryItemByPOLineId(POLineId As Integer, POTypeId As Integer) As Boolean
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim tran As SqlTransaction
        Dim query As String
        Dim ReturnValue As Boolean
        Dim FotDT As New DataTable

        ' The left join means a missing tblFlowersInventory row does not by itself exclude an
        ' item; the BoxId IS NULL filter decides. The selection is read into a table before this
        ' method's connection opens, so the list is fixed before any delete starts.
        query = " SELECT tblPurchaseOrderInventoryItems.InventoryItemId FROM dbo.tblPurchaseOrderInventoryItems LEFT OUTER JOIN tblFlowersInventory ON"
        query &= " tblPurchaseOrderInventoryItems.InventoryItemId = tblFlowersInventory.InventoryItemId"
        query &= " WHERE tblPurchaseOrderInventoryItems.POLineId = " & POLineId.ToString & " AND  tblPurchaseOrderInventoryItems.POTypeId = " & POTypeId.ToString
        query &= " AND BoxId IS NULL"
        FotDT = GetDataTable(query)

        With cmd
            Try
                '  Open Connection
                cn.Open()
                '  Start Transaction
                tran = cn.BeginTransaction
                '  Assign Connection and Transaction objects to a command object
                .Connection = cn
                .CommandType = CommandType.Text
                .Transaction = tran

                ' Each selected item costs three statements: the link row, the inventory row, then
                ' a decrement on the owning order line. For example, three loose items on a
                ' flowers line delete three rows from each table and lower that line's
                ' BoxesInTransit by three.
                For Each DR As DataRow In FotDT.Rows

                    query = " DELETE FROM tblPurchaseOrderInventoryItems WHERE InventoryItemId = " + FormatSQLString(DR.Item("InventoryItemId").ToString)
                    .CommandText = query
                    .ExecuteNonQuery()

                    query = " DELETE FROM tblInventoryItems WHERE InventoryItemId = " + FormatSQLString(DR.Item("InventoryItemId").ToString)
                    .CommandText = query
                    .ExecuteNonQuery()

                    ' Flowers lines keep their counter in tblFlowerOrderLines; every other PO type
                    ' updates tblProductOrderLines.
                    If POTypeId = POTypes.Flowers Then
                        query = " UPDATE tblFlowerOrderLines SET  "
                        query &= " BoxesInTransit = BoxesInTransit - 1"
                        query &= " WHERE POLineId = " & POLineId.ToString
                        .CommandText = query
                        .ExecuteNonQuery()
                    Else
                        query = " UPDATE tblProductOrderLines SET  "
                        query &= " BoxesInTransit = BoxesInTransit - 1"
                        query &= " WHERE POLineId = " & POLineId.ToString
                        .CommandText = query
                        .ExecuteNonQuery()
                    End If

                Next

                ReturnValue = True
                '  Commit Transaction
                tran.Commit()
            Catch ex As Exception
                '  There was an error. Rollback transaction
                If tran IsNot Nothing Then tran.Rollback()
                ReturnValue = False
                Throw ex
            Finally
                '  Close Connection
                cn.Close()
                cn.Dispose()
                .Dispose()
                ' Open or BeginTransaction can fail before tran is assigned, so the transaction is
                ' disposed, and rolled back above, only when it exists.
                If tran IsNot Nothing Then tran.Dispose()
            End Try
        End With

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Performs the same transactional removal and BoxesInTransit decrement as
    ''' DeletePurchaseOrderInventoryItemByPOLineId but returns how many items were selected for
    ''' removal, e.g. four loose items give 4 and a line with none gives 0. On failure the
    ''' transaction is rolled back and the exception rethrown.
    ''' </summary>
    Public Function DeletePurchaseOrderInventoryItemByPO(POLineId As Integer, POTypeId As Integer) As Integer
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim tran As SqlTransaction
        Dim query As String
        Dim ReturnValue As Integer
        Dim FotDT As New DataTable

        query = " SELECT tblPurchaseOrderInventoryItems.InventoryItemId FROM dbo.tblPurchaseOrderInventoryItems LEFT OUTER JOIN tblFlowersInventory ON"
        query &= " tblPurchaseOrderInventoryItems.InventoryItemId = tblFlowersInventory.InventoryItemId"
        query &= " WHERE tblPurchaseOrderInventoryItems.POLineId = " & POLineId.ToString & " AND  tblPurchaseOrderInventoryItems.POTypeId = " & POTypeId.ToString
        query &= " AND BoxId IS NULL"
        FotDT = GetDataTable(query)

        With cmd
            Try
                '  Open Connection
                cn.Open()
                '  Start Transaction
                tran = cn.BeginTransaction
                '  Assign Connection and Transaction objects to a command object
                .Connection = cn
                .CommandType = CommandType.Text
                .Transaction = tran

                For Each DR As DataRow In FotDT.Rows

                    query = " DELETE FROM tblPurchaseOrderInventoryItems WHERE InventoryItemId = " + FormatSQLString(DR.Item("InventoryItemId").ToString)
                    .CommandText = query
                    .ExecuteNonQuery()

                    query = " DELETE FROM tblInventoryItems WHERE InventoryItemId = " + FormatSQLString(DR.Item("InventoryItemId").ToString)
                    .CommandText = query
                    .ExecuteNonQuery()

                    If POTypeId = POTypes.Flowers Then
                        query = " UPDATE tblFlowerOrderLines SET  "
                        query &= " BoxesInTransit = BoxesInTransit - 1"
                        query &= " WHERE POLineId = " & POLineId.ToString
                        .CommandText = query
                        .ExecuteNonQuery()
                    Else
                        query = " UPDATE tblProductOrderLines SET  "
                        query &= " BoxesInTransit = BoxesInTransit - 1"
                        query &= " WHERE POLineId = " & POLineId.ToString
                        .CommandText = query
                        .ExecuteNonQuery()
                    End If

                Next

                ReturnValue = FotDT.Rows.Count
                '  Commit Transaction
                tran.Commit()
            Catch ex As Exception
                '  There was an error. Rollback transaction
                If tran IsNot Nothing Then tran.Rollback()
                ReturnValue = -1
                Throw ex
            Finally
                '  Close Connection
                cn.Close()
                cn.Dispose()
                .Dispose()
                If tran IsNot Nothing Then tran.Dispose()
            End Try
        End With

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Reads the FlowerOrderId stored on a PO line, from tblFlowerOrderLines for flowers and
    ''' tblProductOrderLines otherwise. ExecuteScalar gives the first column of the first row; when
    ''' no line matches it returns Nothing, which the Integer conversion turns into 0.
    ''' </summary>
    Public Function GetPurchaseOrderIdFromPOLineId(POLineId As Integer, POTypeId As Integer) As Integer
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim query As String
        Dim ReturnValue As Integer

        With cmd
            Try
                '  Open Connection
                cn.Open()
                '  Assign Connection object to the command object
                .Connection = cn
                .CommandType = CommandType.Text
                If POTypeId = POTypes.Flowers Then
                    query = " SELECT FlowerOrderId FROM tblFlowerOrderLines WHERE POLineId = " & POLineId.ToString
                Else
                    query = " SELECT FlowerOrderId FROM tblProductOrderLines WHERE POLineId = " & POLineId.ToString
                End If
                '  Assign query to the command object
                .CommandText = query
                '  Execute the query
                ReturnValue = .ExecuteScalar()
            Catch ex As Exception
                Throw ex
            Finally
                '  Close Connection
                cn.Close()
                cn.Dispose()
                .Dispose()

            End Try
        End With

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Resolves the POId of a PO line through qryFlowerOrderLines or qryProductOrderLines, chosen
    ''' by PO type; an unmatched line yields 0 as in GetPurchaseOrderIdFromPOLineId.
    ''' </summary>
    Public Function GetPOIdFromPOLineId(POLineId As Integer, POTypeId As Integer) As Integer
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim query As String
        Dim ReturnValue As Integer

        With cmd
            Try
                '  Open Connection
                cn.Open()
                '  Assign Connection object to the command object
                .Connection = cn
                .CommandType = CommandType.Text
                If POTypeId = POTypes.Flowers Then
                    query = " SELECT POId FROM qryFlowerOrderLines WHERE POLineId = " & POLineId.ToString
                Else
                    query = " SELECT POId FROM qryProductOrderLines WHERE POLineId = " & POLineId.ToString
                End If
                '  Assign query to the command object
                .CommandText = query
                '  Execute the query
                ReturnValue = .ExecuteScalar()
            Catch ex As Exception
                Throw ex
            Finally
                '  Close Connection
                cn.Close()
                cn.Dispose()
                .Dispose()

            End Try
        End With

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Looks up a POId by FlowerOrderId instead of by line. Several lines can share one
    ''' FlowerOrderId, and ExecuteScalar keeps only the first row returned; with no ORDER BY, which
    ''' matching line supplies the value is not fixed.
    ''' </summary>
    Public Function GetPOIdFromFlowerOrderId(FlowerOrderId As Integer, POTypeId As Integer) As Integer
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim query As String
        Dim ReturnValue As Integer

        With cmd
            Try
                '  Open Connection
                cn.Open()
                '  Assign Connection object to the command object
                .Connection = cn
                .CommandType = CommandType.Text
                If POTypeId = POTypes.Flowers Then
                    query = " SELECT POId FROM qryFlowerOrderLines WHERE FlowerOrderId = " & FlowerOrderId.ToString
                Else
                    query = " SELECT POId FROM qryProductOrderLines WHERE FlowerOrderId = " & FlowerOrderId.ToString
                End If
                '  Assign query to the command object
                .CommandText = query
                '  Execute the query
                ReturnValue = .ExecuteScalar()
            Catch ex As Exception
                Throw ex
            Finally
                '  Close Connection
                cn.Close()
                cn.Dispose()
                .Dispose()

            End Try
        End With

        Return ReturnValue
    End Function


    ''' <summary>
    ''' Returns the vendors of one flower order shipment with their names and AWB format fields,
    ''' sorted by vendor name and mapped by LoadFlowerOrderShipmentVendor. A caller may pass
    ''' ContextCommand to run the read on its own open connection and transaction; its CommandText
    ''' is overwritten and it stays open for the caller. Without it the method opens, closes and
    ''' disposes its own connection. Errors are not rethrown: the result becomes Nothing, so callers
    ''' must check for Nothing as well as for an empty list.
    ''' </summary>
    Public Function GetFlowerOrderShipmentVendors(Id As Integer,
                                                  Optional ContextCommand As SqlCommand = Nothing) As List(Of FlowerOrderShipmentVendor)

        Dim cn As SqlConnection
        Dim cmd As SqlCommand
        Dim dr As SqlDataReader
        Dim FlowerOrderShipmentVendors As New List(Of FlowerOrderShipmentVendor)

        If ContextCommand IsNot Nothing Then
            cmd = ContextCommand
        Else
            cn = New SqlConnection(ConnString)
            cmd = New SqlCommand
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
        End If

        Try

            cmd.CommandText = "SELECT tblFlowerOrderShipmentsVendors.FlowerOrderShipmentVendorId, " &
                                "tblFlowerOrderShipmentsVendors.FlowerOrderShipmentId," &
                                "tblFlowerOrderShipmentsVendors.VendorId, " &
                                "tblFlowerOrderShipmentsVendors.HomeAWB, " &
                                "tblVendors.Name," &
                                "tblVendors.AWBFormat," &
                                "tblVendors.AWBFormatTraslate" &
                                " FROM tblFlowerOrderShipmentsVendors" &
                                " INNER JOIN tblVendors ON tblFlowerOrderShipmentsVendors.VendorId = tblVendors.VendorId" &
                                " WHERE FlowerOrderShipmentId = " & Id.ToString & " ORDER BY tblVendors.Name"

            dr = cmd.ExecuteReader()

            While dr.Read()

                FlowerOrderShipmentVendors.Add(LoadFlowerOrderShipmentVendor(dr))

            End While


        Catch ex As Exception
            FlowerOrderShipmentVendors = Nothing
        Finally
            ' Only resources created here are released; a supplied command and its connection
            ' remain the caller's.
            If ContextCommand Is Nothing Then
                cn.Close()
                cmd.Dispose()
                cn.Dispose()
            End If

            ' The reader is closed even when the loop stops early, which a shared connection needs
            ' before it can run its next command.
            If dr IsNot Nothing Then
                If dr.IsClosed = False Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If

        End Try

        Return FlowerOrderShipmentVendors

    End Function

    ''' <summary>
    ''' Maps the current row of an open reader into a new FlowerOrderShipmentVendor. The reader must
    ''' already be on a row holding the columns selected in GetFlowerOrderShipmentVendors, with the
    ''' vendor's Name landing in VendorName. It does not advance the reader, so the caller's Read
    ''' loop controls iteration.
    ''' </summary>
    Public Function LoadFlowerOrderShipmentVendor(DataReader As IDataReader) As FlowerOrderShipmentVendor

        Dim FlowerOrderShipmentVendor As New FlowerOrderShipmentVendor
        With DataReader
            FlowerOrderShipmentVendor.Id = Cast(.Item("FlowerOrderShipmentVendorId"), TypeCode.Int32, False)
            FlowerOrderShipmentVendor.FlowerOrderShipmentId = Cast(.Item("FlowerOrderShipmentId"), TypeCode.Int32, False)
            FlowerOrderShipmentVendor.VendorId = Cast(.Item("VendorId"), TypeCode.Int32, False)
            FlowerOrderShipmentVendor.HomeAWB = Cast(.Item("HomeAWB"), TypeCode.String, False)
            FlowerOrderShipmentVendor.VendorName = Cast(.Item("Name"), TypeCode.String, False)
            FlowerOrderShipmentVendor.AWBFormat = Cast(.Item("AWBFormat"), TypeCode.String, False)
            FlowerOrderShipmentVendor.AWBFormatTraslate = Cast(.Item("AWBFormatTraslate"), TypeCode.String, False)

        End With

        Return FlowerOrderShipmentVendor

    End Function

    ''' <summary>
    ''' Checks the integration code of each product order line on a flower order shipment and
    ''' returns one EventLogItem per invalid code; an empty list means every code passed or the
    ''' shipment has no lines.
    ''' </summary>
    Public Function ValidateFloweOrderShipmentIntegrationCodes(FlowerOrderShipmentId As Integer) As List(Of JalriNo.Common.BusinessEntities.EventLogItem)

        Dim ReturnValue As New List(Of JalriNo.Common.BusinessEntities.EventLogItem)
        Dim FlowerOrderShipmentLinesDT As New DataTable
        Dim POLineIdList As String = ""
        Dim IntegrationCodesDT As New DataTable
        FlowerOrderShipmentLinesDT = GetThinFlowerOrderShipmentLinesDataTable(FlowerOrderShipmentId, Nothing)
        For Each DR As DataRow In FlowerOrderShipmentLinesDT.Rows
            POLineIdList &= DR.Item("POLineId").ToString & ","
        Next
        POLineIdList = POLineIdList.TrimEnd(","c)
        ' With no shipment lines the list is empty, the lookup is skipped, and the new empty table
        ' makes the loop below do nothing.
        If POLineIdList <> "" Then IntegrationCodesDT = GetIntegrationProductOrderLines(POLineIdList)
        For Each DR As DataRow In IntegrationCodesDT.Rows
            Dim StrValue As String = ""
            Dim RecipeId As Integer
            Dim IsValid As Boolean = False

            StrValue = DR.Item("IntegrationCode").ToString.Trim
            RecipeId = DR.Item("RecipeId")

            ' A valid code has exactly one hyphen with four characters before it and three after,
            ' measured after trimming: 'AB12-XYZ' passes, 'AB1-XYZ' and 'AB12-XY-Z' fail, and an
            ' empty code splits into one part and fails.
            Dim Arr = StrValue.Split("-"c)
            If Arr.Length < 2 Or Arr.Length > 2 Then
                IsValid = False
            Else
                If Arr(0).Length = 4 And Arr(1).Length = 3 Then
                    IsValid = True
                Else
                    IsValid = False
                End If
            End If

            If IsValid = False Then
                Dim Ev1 As New JalriNo.Common.BusinessEntities.EventLogItem
                Ev1.Message = "Invalid Integration Code: '" & StrValue.ToString & "' for recipe: '" & RecipeId.ToString & "'"
                ReturnValue.Add(Ev1)
            End If
        Next

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Sets a new Status on the production-planning rows of each given order line in one
    ''' transaction, so either every line changes or none do and the exception is rethrown.
    ''' AnalisysType 'Real' touches each row of the line whose Status is not 0, whatever its
    ''' scenario; any other value touches only Status 1 rows of ScenarioId and detaches them from
    ''' it. An empty OrderLineIds list commits nothing and returns True.
    ''' </summary>
    Public Function ChangeProductionPlanningOrderLinesStatus(OrderLineIds As List(Of Integer), ListOfBoxes As List(Of Integer), Status As Integer, AnalisysType As String, ScenarioId As Integer) As Boolean

        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim tran As SqlTransaction
        Dim query As String
        Dim ReturnValue As Boolean

        Dim i As Integer = 0
        Dim Top As Integer = OrderLineIds.Count
        Dim CurrentOrderLineId As Integer
        Dim OrderLineStatusDT As New DataTable


        With cmd
            Try
                '  Open Connection
                cn.Open()
                '  Start Transaction
                tran = cn.BeginTransaction
                '  Assign Connection and Transaction objects to a command object
                .Connection = cn
                .CommandType = CommandType.Text
                .Transaction = tran

                For i = 0 To Top - 1

                    CurrentOrderLineId = OrderLineIds(i)

                    query = ""

                    If AnalisysType = "Real" Then
                        query = " SELECT * FROM tblproductionPlanningOrderLines WHERE OrderLineId = " & CurrentOrderLineId.ToString & " AND Status <> 0"
                        ' The select is given the command that carries the open transaction, the
                        ' same command the updates below use.
                        OrderLineStatusDT = GetDataTable(query, cmd)
                        For Each DR As DataRow In OrderLineStatusDT.Rows
                            ' Boxes is written back with the value just read, so in effect only
                            ' Status changes; the OrderLineProductId IS NULL condition leaves
                            ' selected rows that belong to an order line product untouched.
                            query = " UPDATE tblproductionPlanningOrderLines SET Boxes = " & DR.Item("Boxes").ToString & ", Status = " & Status.ToString
                            query &= " WHERE ProductionPlanningOrderLineId = " & DR.Item("ProductionPlanningOrderLineId").ToString & " AND OrderLineProductId IS NULL "
                            .CommandText = query
                            .ExecuteNonQuery()
                        Next

                    Else
                        query = " SELECT * FROM tblproductionPlanningOrderLines WHERE OrderLineId = " & CurrentOrderLineId.ToString & " AND Status = 1 AND ScenarioId = " & ScenarioId.ToString
                        OrderLineStatusDT = GetDataTable(query, cmd)
                        For Each DR As DataRow In OrderLineStatusDT.Rows
                            ' Clearing ScenarioId takes the row out of the scenario, so a repeat
                            ' call with the same ScenarioId no longer selects it.
                            query = " UPDATE tblproductionPlanningOrderLines SET Boxes = " & DR.Item("Boxes").ToString & ", Status = " & Status.ToString & ", ScenarioId = NULL"
                            query &= " WHERE ProductionPlanningOrderLineId = " & DR.Item("ProductionPlanningOrderLineId").ToString & " AND OrderLineProductId IS NULL "
                            .CommandText = query
                            .ExecuteNonQuery()
                        Next

                    End If

                Next
                ReturnValue = True
                '  Commit Transaction
                tran.Commit()
            Catch ex As Exception
                '  There was an error. Rollback transaction
                If tran IsNot Nothing Then tran.Rollback()
                ReturnValue = False
                Throw ex
            Finally
                '  Close Connection
                cn.Close()
                cn.Dispose()
                .Dispose()
                If tran IsNot Nothing Then tran.Dispose()
            End Try
        End With

        Return ReturnValue


    End Function

#End Region
End Class

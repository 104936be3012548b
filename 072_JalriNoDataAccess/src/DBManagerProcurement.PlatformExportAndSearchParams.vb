' Procurement data access: it builds platform labels for a purchase order's lines, moves boxes of
' a marketplace order line to another vendor, updates a production planning line's product,
' publishes purchase orders to a service bus topic and flags them as exported, and reads shipment
' box data through stored procedures. Most methods open their own SqlConnection from ConnString.
' GenerateLabelsPlattform instead opens one command and passes it to its line-reading and
' numbering helpers, so they share one connection. On the export path,
' QueueExportPurchaseOrderToPlatform loads each order, sends it as JSON and then calls
' PurchaseOrderChekedExportToPlatform. The two nested classes carry search filters and paging
' values built on SearchParam.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports System.Text
Imports JalriNo.Infra
Imports JalriNo.Infra.ServiceBus
Imports Microsoft.ServiceBus.Messaging
Imports Newtonsoft.Json
Imports JalriNo.Common.Core.Tools

Partial Public Class DBManagerProcurement
    Inherits Common.DataAccess.DBManagerCommon

#Region "Public Methods"

    Public Enum DateType
        DueDate
        ShippingDate
    End Enum

#Region "MP Purchase Orders"

    ''' <summary>
    ''' Only one of the two orders drives the work. When ProductPurchaseOrder is Nothing the flower
    ''' order's lines are read, otherwise the product order's lines, so a call with both Nothing
    ''' throws NullReferenceException on FlowerPurchaseOrder.Id. The connection opened below stays
    ''' attached to myCommand, which every helper call reuses.
    ''' </summary>
    Public Sub GenerateLabelsPlattform(ProductPurchaseOrder As ProductPurchaseOrder, FlowerPurchaseOrder As FlowerPurchaseOrder)

        Dim dt As DataTable
        Dim POLineId As Integer
        Dim filtro As String
        Dim Lines() As DataRow

        Dim myCommand As SqlCommand
        Dim myConnection = New System.Data.SqlClient.SqlConnection(ConnString)
        myCommand = New SqlCommand

        myConnection.Open()

        myCommand.Connection = myConnection
        myCommand.CommandType = CommandType.Text

        If ProductPurchaseOrder Is Nothing Then
            dt = GetFlowerOrderLinesByFlowerOrderIds(CStr(FlowerPurchaseOrder.Id), myCommand)
        Else
            dt = GetProductOrderLinesByFlowerOrderIds(CStr(ProductPurchaseOrder.Id), myCommand)
        End If

        ' For each row, dt.Select gathers all rows of the same PO line. For example, POLineId 42
        ' builds the filter "POLineId = 42", and that set goes to
        ' GenerateConsecutiveNumbersPlatform along with whichever order was given.
        For Each dtrLine As DataRow In dt.Rows

            POLineId = CInt(dtrLine("POLineId"))

            filtro = "POLineId = " & POLineId.ToString()

            Lines = dt.Select(filtro)

            If ProductPurchaseOrder Is Nothing Then
                GenerateConsecutiveNumbersPlatform(FlowerPurchaseOrder.Id, Nothing, FlowerPurchaseOrder, POLineId, Lines, myCommand)
            Else
                GenerateConsecutiveNumbersPlatform(ProductPurchaseOrder.Id, ProductPurchaseOrder, Nothing, POLineId, Lines, myCommand)
            End If

        Next

    End Sub


#End Region


#Region "Vendor Labor - Box Assignment"

    ''' <summary>
    ''' Reassigns boxes of a purchase order line to the vendor whose code is VendorCode, but only
    ''' when the line's order belongs to a marketplace vendor; for any other vendor, or for a
    ''' POLineId with no match, nothing is written. It records the assignment in
    ''' tblPurcharseOrderLinesAndVendors and then moves up to Boxes inventory items of the line from
    ''' the order's vendor to the new one.
    ''' </summary>
    Public Sub AssignedBoxesToVendor(VendorCode As String, Boxes As Integer, POLineId As Integer, POTypeId As Integer)
        Dim da_oneVendor As DataTable
        Dim dt_purchaseOrder As DataTable
        Dim m_oDBManagerVendors As New DBManagerVendors(ConnString)
        Dim Select_Command As String
        Dim myConnection As SqlConnection
        Dim myCommand As SqlCommand
        Dim MarketPlace = False
        Dim nBoxes As Integer
        Dim VendorID As Integer

        Try
            dt_purchaseOrder = GetPurchaseOrderByPOLineId(POLineId)
            If dt_purchaseOrder.Rows.Count > 0 Then
                ' The first row supplies the order's marketplace flag, box count and owning
                ' vendor; a DBNull in any of these columns throws InvalidCastException on
                ' conversion.
                MarketPlace = dt_purchaseOrder.Rows(0).Item("MarketPlace")
                nBoxes = dt_purchaseOrder.Rows(0).Item("Boxes")
                VendorID = dt_purchaseOrder.Rows(0).Item("VendorId")

                If MarketPlace = True Then

                    myConnection = New System.Data.SqlClient.SqlConnection(ConnString)
                    myCommand = New SqlCommand

                    myConnection.Open()

                    myCommand.Connection = myConnection
                    da_oneVendor = m_oDBManagerVendors.GetVendorsByCode(VendorCode)

                    ' GetVendorsByCode must return at least one row; an unknown code makes Rows(0)
                    ' throw before anything has been inserted.
                    Dim AssignedVendorId = CInt(da_oneVendor.Rows(0).Item("VendorId"))
                    Select_Command = " INSERT INTO tblPurcharseOrderLinesAndVendors( [POType], [POLineId] , [Boxes] , [VendorId] , [DateCreated] ) "
                    Select_Command = Select_Command & " VALUES(@POType, @POLineId , @Boxes , @VendorId , @DateCreated) "

                    myCommand.Parameters.AddWithValue("@POType", POTypeId)
                    myCommand.Parameters.AddWithValue("@POLineId", POLineId)
                    myCommand.Parameters.AddWithValue("@Boxes", Boxes)
                    myCommand.Parameters.AddWithValue("@VendorId", AssignedVendorId)
                    myCommand.Parameters.AddWithValue("@DateCreated", DateTime.Now)

                    myCommand.CommandType = CommandType.Text
                    myCommand.CommandText = Select_Command
                    myCommand.ExecuteNonQuery()
                    ' The parameters are cleared because the same command object is reused for the
                    ' plain-text updates below.
                    myCommand.Parameters.Clear()

                    ' VendorID is the order's original vendor, so only items still assigned to it
                    ' are picked, capped by TOP. For example, Boxes = 3 with five such items moves
                    ' three and leaves two; Boxes = 0 selects none.
                    Select_Command = "SELECT TOP " + Boxes.ToString() + " * FROM tblPurchaseOrderInventoryItems WHERE POLineId = " + POLineId.ToString() + " AND VendorId = " + VendorID.ToString()
                    dt_purchaseOrder = MyBase.GetDataTable(Select_Command)

                    ' Each selected item is updated on its own by PurchaseOrderInventoryItemId.
                    ' Items moved by an earlier call no longer match VendorID, so they are not
                    ' picked again.
                    For Each dr3 As DataRow In dt_purchaseOrder.Rows
                        Select_Command = "UPDATE tblPurchaseOrderInventoryItems SET VendorId = " + AssignedVendorId.ToString() + " WHERE PurchaseOrderInventoryItemId = " + dr3("PurchaseOrderInventoryItemId").ToString()

                        myCommand.CommandType = CommandType.Text
                        myCommand.CommandText = Select_Command
                        myCommand.ExecuteNonQuery()
                    Next

                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns the line joined with its flower order and vendor, giving MarketPlace, FlowerOrderId
    ''' and VendorId beside the tblProductOrderLines columns. An unmatched POLineId yields an empty
    ''' table, which AssignedBoxesToVendor treats as nothing to do.
    ''' </summary>
    Private Function GetPurchaseOrderByPOLineId(POLineId As Integer) As DataTable

        Dim myConnection = New System.Data.SqlClient.SqlConnection(ConnString)
        Dim myCommand = New SqlCommand

        myConnection.Open()

        myCommand.Connection = myConnection

        Dim Select_Command = " SELECT tblvendors.MarketPlace,tblFlowerOrders.FlowerOrderId,tblFlowerOrders.VendorId,tblProductOrderLines.* "
        Select_Command &= " FROM tblProductOrderLines "
        Select_Command &= " INNER JOIN tblFlowerOrders ON tblProductOrderLines.FlowerOrderId = tblFlowerOrders.FlowerOrderId "
        Select_Command &= " INNER JOIN tblvendors On tblFlowerOrders.VendorId = tblVendors.VendorId "
        Select_Command &= " WHERE tblProductOrderLines.POLineId = " + POLineId.ToString()

        myCommand.CommandType = CommandType.Text
        myCommand.CommandText = Select_Command

        Dim dt As New DataTable
        Dim oDA As New SqlClient.SqlDataAdapter(myCommand)
        oDA.Fill(dt)
        myConnection.Close()

        Return dt
    End Function
#End Region


#Region "ProductionPlanningOrder"


    ''' <summary>
    ''' Runs the UpdateProductionPlanningOrderLineProduct procedure, and Result becomes True once it
    ''' completes. Any failure propagates as an exception, because the Finally only disposes the
    ''' command, so False is never returned.
    ''' </summary>
    Public Function UpdateProductionPlanningOrderLineProduct(ProductId As Integer, ProductionPlanningOrderLineId As Integer) As Boolean
        Dim Result As Boolean = False

        Using myConnection = New SqlConnection(ConnString)

            Dim myCommand = New SqlCommand

            myConnection.Open()

            myCommand.Connection = myConnection
            myCommand.CommandType = CommandType.StoredProcedure

            myCommand.Parameters.AddWithValue("@ProductId", ProductId)
            myCommand.Parameters.AddWithValue("@ProductionPlanningOrderLineId", ProductionPlanningOrderLineId)

            myCommand.CommandText = "UpdateProductionPlanningOrderLineProduct"

            Try
                myCommand.ExecuteNonQuery()

                Result = True
            Finally
                myCommand.Dispose()
            End Try
        End Using

        Return Result
    End Function

#End Region

#End Region

#Region "Platform"

    ''' <summary>
    ''' Publishes each listed purchase order to the JalriNoTopic topic, creating the topic first if
    ''' it does not exist. PurchaseOrderListId and VendorCodeList are matched by position through
    ''' BindPO, so the vendor list needs at least as many entries as the id list. Any exception that
    ''' reaches the outer Catch makes the method return False, and orders sent before that point
    ''' stay sent.
    ''' </summary>
    Public Function QueueExportPurchaseOrderToPlatform(PoType As POTypes, PurchaseOrderListId As List(Of String), VendorCodeList As List(Of String)) As Boolean

        Dim result As Boolean = False
        Dim CompanyCode As String
        Dim TopicName As String = "JalriNoTopic"
        Dim oDbManagerCompanies As DBManagerCompanies
        Dim Topic As TopicManager
        Dim Message As BrokeredMessage
        Dim countTrying As Integer = 0
        Try
            ' Settings
            Topic = New TopicManager(TopicName)
            If Not Topic.TopicExists Then Topic.CreateTopic()
            oDbManagerCompanies = New DBManagerCompanies(Me.connectionString)
            Dim localComp As DataRow = oDbManagerCompanies.GetCompany
            ' The local company's Code is read once and attached to every message.
            CompanyCode = localComp.Item("Code").ToString
            Dim BindPO As Integer = 0
            For Each lsPoItem As String In PurchaseOrderListId
                Dim typePO As String
                Dim purchaseOrder As Object

                ' Any PoType other than Flowers is loaded as a product order. The id string is
                ' converted to Int64 first, so a value outside the Integer range fails in CInt
                ' with an OverflowException and ends the whole call with False.
                If PoType = POTypes.Flowers Then
                    ' FlowerPurchase
                    purchaseOrder = Me.GetFlowerPurchaseOrder(CInt(System.Convert.ToInt64(lsPoItem)))
                    typePO = "JalriNo.BusinessEntities.FlowerPurchaseOrder, JalriNo.BusinessEntities"
                Else
                    ' MaterialPurchase
                    purchaseOrder = Me.GetProductPurchaseOrder(CInt(System.Convert.ToInt64(lsPoItem)))
                    typePO = "JalriNo.BusinessEntities.ProductPurchaseOrder, JalriNo.BusinessEntities"
                End If

                While True
                    Try
                        ' Build Message
                        Dim serializePO As String = JsonConvert.SerializeObject(purchaseOrder)
                        Dim dictionary As New Dictionary(Of String, Object)
#Region "Dictionary"
                        dictionary.Add("Code", VendorCodeList(BindPO))
                        dictionary.Add("CompanyCode", CompanyCode)
                        dictionary.Add("PurchaseOrderId", lsPoItem)
#End Region
                        'Send Message
                        Topic.TopicMessage(serializePO, dictionary)
                        ' The exported flag is set only after TopicMessage returns without error.
                        ' A failure in either step leads to the retry Catch, so a retry after the
                        ' flag update fails sends the same message again.
                        Me.PurchaseOrderChekedExportToPlatform(CInt(lsPoItem))
                        result = True
                        Exit While
                    Catch ex As Exception
                        ' On failure the loop retries only while result is still False.
                        ' countTrying goes 0, 1, 2 with a retry each time, and the next failure,
                        ' at 3, throws; the throw reaches the outer Catch and the method returns
                        ' False. countTrying is not reset between orders, so those three retries
                        ' are shared by the whole list. Once any order has been sent, result stays
                        ' True, so a later failure skips retrying and the loop moves on to the
                        ' next order.
                        Do While (result = False And countTrying <= 3)
                            If countTrying = 3 Then
                                Throw New Exception(ex.Message)
                            End If
                            countTrying += 1
                            result = False
                            Continue While
                        Loop
                        Exit While
                    End Try
                End While

                BindPO += 1
            Next
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Sets ExportToPlatform = 1 on the tblFlowerOrders row whose FlowerOrderId equals the id. An
    ''' id with no row updates nothing and still returns True, while any database error is swallowed
    ''' and returns False.
    ''' </summary>
    Public Function PurchaseOrderChekedExportToPlatform(PurchaseOrderId As Integer) As Boolean
        Dim result As Boolean = True
        Try
            Using connection As New SqlClient.SqlConnection(Me.ConnString)
                Dim myUpdateQuery = String.Empty
                myUpdateQuery = "UPDATE tblFlowerOrders SET ExportToPlatform = 1 "
                myUpdateQuery += String.Format("WHERE FlowerOrderId = {0}", PurchaseOrderId)
                Dim commandTagTypesPo As New SqlClient.SqlCommand
                commandTagTypesPo.CommandType = CommandType.Text
                commandTagTypesPo.CommandText = myUpdateQuery
                connection.Open()
                commandTagTypesPo.Connection = connection
                commandTagTypesPo.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function


#End Region

    ''' <summary>
    ''' Returns the scalar from the IsLEAWBShipment procedure as a Boolean. No result row gives
    ''' Nothing, which converts to False, while a DBNull value throws InvalidCastException.
    ''' </summary>
    Public Function IsLEAWBShipment(FlowerOrderShipmentId As Integer) As Boolean
        Dim Result As Boolean = False
        Dim da As New DataTable
        Dim conn As New SqlConnection(ConnString)
        Dim MyCommand As New SqlClient.SqlCommand
        Dim oDA As New SqlClient.SqlDataAdapter
        Try
            If conn.State = ConnectionState.Closed Then
                conn.Open()
            End If

            MyCommand.Connection = conn
            MyCommand.CommandType = CommandType.StoredProcedure
            MyCommand.CommandText = "IsLEAWBShipment"
            MyCommand.Parameters.AddWithValue("@FlowerOrderShipmentId", FlowerOrderShipmentId)

            Result = CType(MyCommand.ExecuteScalar, Boolean)
        Catch ex As Exception
            Throw
        Finally
            ' The Finally closes and disposes the connection on success and on failure; the bare
            ' Throw in the Catch rethrows with the original stack trace.
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            MyCommand.Dispose()
            conn.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Fills a table from GetFlowerOrderShipmentLinesBoxes for one shipment. The id is sent as a
    ''' string, leaving SQL Server to convert it to the procedure's parameter type.
    ''' </summary>
    Public Function GetFlowerOrderShipmentLinesBoxesCSFI(FlowerOrderShipmentId As Integer) As DataTable

        Dim oDA As New SqlClient.SqlDataAdapter
        Dim dt As New DataTable
        Dim conn As New SqlConnection(ConnString)
        Dim MyCommand As New SqlClient.SqlCommand
        Try

            conn.Open()

            MyCommand.Connection = conn

            MyCommand.CommandType = CommandType.StoredProcedure

            MyCommand.CommandText = "GetFlowerOrderShipmentLinesBoxes"

            MyCommand.Parameters.AddWithValue("@FlowerOrderShipmentId", FlowerOrderShipmentId.ToString)
            oDA.SelectCommand = MyCommand
            oDA.Fill(dt)

        Catch ex As Exception
            Throw
        Finally
            conn.Close()
            MyCommand.Dispose()
            conn.Dispose()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Counts the tblBusinessUnitStructure rows at _Level = 2. The Object from ExecuteScalar is
    ''' converted to Integer implicitly, and the Finally still closes the connection after the
    ''' Return inside the Try.
    ''' </summary>
    Public Function GetCountFacilities() As Integer
        Dim conn As New SqlConnection(ConnString)
        Dim MyCommand As New SqlClient.SqlCommand

        Try
            conn.Open()
            MyCommand.Connection = conn
            MyCommand.CommandType = CommandType.Text
            MyCommand.CommandText = "SELECT COUNT(*) FROM tblBusinessUnitStructure where _Level = 2"
            Dim count As Integer = MyCommand.ExecuteScalar

            Return count

        Catch ex As Exception
            Throw
        Finally
            conn.Close()
            MyCommand.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Passes the order ids as one JSON array string; for example, a list holding 12 and 15 becomes
    ''' "[12,15]". Returns True when the procedure's scalar is above zero, and no result row leaves
    ''' count at 0, which gives False.
    ''' </summary>
    Public Function ValidateOrderLinesByFacility(FlowerOrderShipmentId As Integer, FlowerOrderIds As List(Of Integer)) As Boolean
        Dim count As Integer
        Dim conn As New SqlConnection(ConnString)
        Dim MyCommand As New SqlClient.SqlCommand
        Try
            conn.Open()
            MyCommand.Connection = conn
            MyCommand.CommandType = CommandType.StoredProcedure
            MyCommand.CommandText = "ValidateOrderLinesByFacility"
            MyCommand.Parameters.AddWithValue("@OrderShipmentId", FlowerOrderShipmentId)
            MyCommand.Parameters.AddWithValue("@OrderIds", JsonConvert.SerializeObject(FlowerOrderIds))
            count = MyCommand.ExecuteScalar

        Catch ex As Exception
            Throw
        Finally
            conn.Close()
            MyCommand.Dispose()
            conn.Dispose()
        End Try

        Return CType(IIf(count > 0, True, False), Boolean)
    End Function
    ''' <summary>
    ''' All six arguments are sent as strings. SortBy and SortMode must not be Nothing, because
    ''' calling ToString on them throws NullReferenceException before the procedure runs.
    ''' </summary>
    Public Function GetFlowerOrderShipmentLinesBoxesByOrderKey(FlowerOrderShipmentId As Integer, PoType As Integer, SortBy As String, SortMode As String, IsFilterByPurchaseOrderId As Integer, FilterValue As Integer) As DataTable

        Dim oDA As New SqlClient.SqlDataAdapter
        Dim dt As New DataTable
        Dim conn As New SqlConnection(ConnString)
        Dim MyCommand As New SqlClient.SqlCommand
        Try

            conn.Open()

            MyCommand.Connection = conn

            MyCommand.CommandType = CommandType.StoredProcedure

            MyCommand.CommandText = "GetFlowerOrderShipmentLinesBoxesByOrderKey"

            MyCommand.Parameters.AddWithValue("@FlowerOrderShipmentId", FlowerOrderShipmentId.ToString)
            MyCommand.Parameters.AddWithValue("@PoType", PoType.ToString)
            MyCommand.Parameters.AddWithValue("@SortBy", SortBy.ToString)
            MyCommand.Parameters.AddWithValue("@SortMode", SortMode.ToString)
            MyCommand.Parameters.AddWithValue("@IsFilterByPurchaseOrderId", IsFilterByPurchaseOrderId.ToString)
            MyCommand.Parameters.AddWithValue("@FilterValue", FilterValue.ToString)

            oDA.SelectCommand = MyCommand
            oDA.Fill(dt)

        Catch ex As Exception
            Throw
        Finally
            conn.Close()
            MyCommand.Dispose()
            conn.Dispose()
        End Try
        Return dt
    End Function
#Region " Shipment Params "
    ''' <summary>
    ''' Filter values for searching flower order shipments, added on top of SearchParam. DateFrom
    ''' and DateTo have no initializer, so they stay DateTime.MinValue until set.
    ''' </summary>
    <Serializable()>
    Public Class SearchFlowerOrderShipmentParam
        Inherits SearchParam
        Public SearchText As String
        Public CarrierId As Integer
        Public VendorId As Integer
        Public DateFrom As DateTime
        Public DateTo As DateTime
    End Class
#End Region

#Region " PO Lines "
    ''' <summary>
    ''' Filter and paging values for product order line searches. DateFrom and DateTo start as
    ''' today's date at midnight, read when each instance is created, while the Nullable fields
    ''' start as Nothing.
    ''' </summary>
    <Serializable()>
    Public Class SearchProductOrderLinesParam
        Inherits SearchParam
        Public CompanyId As Integer
        Public VendorIds As String
        Public DateFrom As DateTime = DateTime.Today
        Public DateTo As DateTime = DateTime.Today
        Public RequestedToVendor As Nullable(Of DateTime)
        Public POId As String
        Public Status As String
        Public Reference As String
        Public DateFilter As String
        Public PendingApproval As Nullable(Of Boolean)

        Public ItemsPerPage As Nullable(Of Integer)
        Public PageNumber As Nullable(Of Integer)
        Public TotalItems As Nullable(Of Integer)
    End Class
#End Region

End Class

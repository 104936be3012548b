' Builds new sale orders from existing ones, and saves order-line vendors and e-commerce approval
' statuses for the sales data manager. The two order-copy methods load a stored order and look up
' each line's product again for the customer and the line's box. They replace the order and line
' ids with -1 and return the order as LZ-compressed, URI-safe JSON. Vendor saving runs on a
' command supplied by the caller and merges the given list into the line's stored vendor rows,
' while vendor reading opens its own connection. Approval saving sends the statuses as XML to a
' stored procedure and collects combo ids from the server's info messages into an extra result
' table.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports System.Data
Imports System.Data.SqlClient
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports System.Linq
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.Enums
Imports System.Xml.Serialization
Imports JalriNo.General.BusinessEntities
Imports GalviNor.Infra.CrossCutting.WCF.Start
Imports System.Configuration
Imports Newtonsoft.Json
Imports LZStringCSharp
Imports System.Dynamic

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "New Flowers Excel "

#Region "Create New Order"

    ''' <summary>
    ''' Returns an empty string when GetSaleOrder finds no order, and rethrows any exception to the
    ''' caller.
    ''' </summary>
    Public Function CreateNewOrderFromOrderId(ByVal OrderId As Integer, ByVal CustomerId As Integer, ByVal UserName As String) As String

        Dim result As String = String.Empty
        Dim order As New SaleOrder
        Dim dbProducts As New JalriNo.Products.DataAccess.DBManagerProducts(Me.connectionString)

        Try
            order = Me.GetSaleOrder(OrderId, "")
            If Not order Is Nothing Then
                For Each line As ThinSaleOrderLine In order.Lines
                    'inject the box
                    Dim products = New List(Of Product)
                    ' The product lookup takes a list of dynamic objects that carry ProductId and
                    ' BoxCode. One object is built per line, so each line costs one lookup call.
                    Dim boxes = New List(Of Dynamic.ExpandoObject)
                    Dim box As Object = New Dynamic.ExpandoObject()
                    box.ProductId = line.Product.Id
                    box.BoxCode = line.Product.Box.BoxCode
                    boxes.Add(box)
                    ' Index 0 is read below only when the lookup returns a product. Otherwise
                    ' the line keeps its original product, pack and bunches.
                    products = dbProducts.GetProductInstancesWithBoxSizeAndCustomer(boxes,
                                    UserName,
                                    CustomerId)

                    ' set new ID
                    line.Id = -1

                    ' setting product
                    If products IsNot Nothing AndAlso products.Count > 0 Then
                        ' Only the first returned product is used. Its pack size fills both Pack
                        ' and Bunches, so a product with Pack 10 gives the line Pack 10 and
                        ' Bunches 10, and the product is flagged Proposed.
                        line.Product = products(0)
                        line.Product.LifeCycle = ProductLifeCycle.Proposed
                        line.Pack = products(0).Pack
                        line.Bunches = products(0).Pack
                    End If
                Next
                ' set new ID
                order.Id = -1
                ' Json Serialization
                Dim json = JsonConvert.SerializeObject(order)
                ' Compress and create output of Lz (common compatible) 
                result = LZString.CompressToEncodedURIComponent(json)
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Follows the same steps as CreateNewOrderFromOrderId, but finds the source order by its
    ''' reference string. Returns an empty string when no order matches.
    ''' </summary>
    Public Function CreateNewOrderFromOrderReference(ByVal OrderReference As String, ByVal CustomerId As Integer, ByVal UserName As String) As String
        Dim order As New SaleOrder
        Dim result As String = String.Empty
        Dim dbProducts As New JalriNo.Products.DataAccess.DBManagerProducts(Me.connectionString)

        Try
            order = Me.GetSaleOrder(OrderReference)
            If Not order Is Nothing Then
                For Each line As ThinSaleOrderLine In order.Lines
                    'inject the box
                    Dim products = New List(Of Product)
                    Dim boxes = New List(Of Dynamic.ExpandoObject)
                    Dim box As Object = New Dynamic.ExpandoObject()
                    box.ProductId = line.Product.Id
                    box.BoxCode = line.Product.Box.BoxCode
                    boxes.Add(box)
                    products = dbProducts.GetProductInstancesWithBoxSizeAndCustomer(boxes,
                                    UserName,
                                    CustomerId)

                    ' set new ID
                    line.Id = -1

                    ' setting product
                    If products IsNot Nothing AndAlso products.Count > 0 Then
                        line.Product = products(0)
                        line.Product.LifeCycle = ProductLifeCycle.Proposed
                        line.Pack = products(0).Pack
                        line.Bunches = products(0).Pack
                    End If
                Next
                ' set new ID
                order.Id = -1
                ' Json Serialization
                Dim json = JsonConvert.SerializeObject(order)
                ' Compress and create output of Lz (common compatible) 
                result = LZString.CompressToEncodedURIComponent(json)
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return result
    End Function

#End Region

#Region "Order Line Vendors"

    ''' <summary>
    ''' Brings one order line's vendor rows into line with the given list, using the caller's
    ''' command and therefore its connection and any transaction it carries. A list that is Nothing
    ''' leaves the table untouched, and an empty list deletes every vendor row of the line. The same
    ''' list object is returned, with VendorCode values replaced by what the database stored.
    ''' </summary>
    Protected Function SaveSaleOrderLineVendors(ByVal SaleOrderLineId As Integer, ByVal SaleOrderLineVendors As List(Of SaleOrderLineVendor), ByVal Command As SqlClient.SqlCommand) As List(Of SaleOrderLineVendor)

        If Not SaleOrderLineVendors Is Nothing Then

            If SaleOrderLineVendors.Count > 0 Then

                Dim dtVendors As New DataTable
                Dim da As New SqlDataAdapter()
                da.SelectCommand = Command

                Dim sqlValues As String = String.Empty
                Dim vendorIndex As Integer = 0
                For Each vendor As SaleOrderLineVendor In SaleOrderLineVendors
                    ' Line id, vendor id and box count are written into the SQL text as numbers,
                    ' while each vendor code goes through a numbered parameter. For two vendors
                    ' this gives rows that use @VendorCode0 and @VendorCode1.
                    sqlValues += String.Format(" SELECT {0} AS OrderLineId, {1} AS VendorId, @VendorCode{2} AS VendorCode, {3} AS Boxes UNION ALL ", SaleOrderLineId, vendor.VendorId, vendorIndex, vendor.Boxes)
                    vendorIndex += 1
                Next

                ' TrimEnd removes trailing characters from the set U, N, I, O, A, L and space, not
                ' the phrase itself. It stops at the lowercase s of "Boxes", so the union ends
                ' with "AS Boxes".
                sqlValues = sqlValues.TrimEnd("UNION ALL".ToCharArray)

                ' Earlier parameters on the shared command are cleared so the numbered vendor-code
                ' parameters do not collide with them.
                Command.Parameters.Clear()

                vendorIndex = 0
                For Each vendor As SaleOrderLineVendor In SaleOrderLineVendors
                    ' A null code is sent as an empty string, and the MERGE stores an empty code
                    ' as '-' on insert.
                    Command.Parameters.AddWithValue("@VendorCode" & vendorIndex, If(vendor.VendorCode, String.Empty))
                    vendorIndex += 1
                Next

                ' Rows are keyed on line, vendor and code. Matched rows get a new box count and
                ' modification time, unmatched list rows are inserted, and stored rows of this
                ' line that are missing from the list are deleted. OUTPUT returns one row per
                ' action, and its inserted columns are null for deletions.
                Command.CommandText = String.Format(";WITH T AS({0})
                                            MERGE tblOrderLineVendors AS Target
                                            USING( 
	                                            SELECT T.OrderLineId, T.VendorId, T.Boxes, T.VendorCode FROM T
                                            ) AS Source ON (Target.OrderLineId = Source.OrderLineId AND Target.VendorId = Source.VendorId AND Target.VendorCode = Source.VendorCode)
                                            WHEN MATCHED THEN
	                                            UPDATE SET Boxes = Source.Boxes, [ModificationUtcDateTime] = GetUTCDate()
                                            WHEN NOT MATCHED  BY TARGET THEN
	                                            INSERT(OrderLineId, VendorId, VendorCode, Boxes, CreationUtcDateTime)
	                                            VALUES(Source.OrderLineId, Source.VendorId, (CASE WHEN Source.VendorCode <> '' THEN Source.VendorCode ELSE '-' END), Source.Boxes, GetUtcDate())
                                            WHEN NOT MATCHED BY SOURCE AND Target.OrderLineId = {1} THEN
	                                            DELETE
                                            OUTPUT $action, inserted.OrderLineId, inserted.VendorId, inserted.Boxes, inserted.VendorCode;", sqlValues, SaleOrderLineId)
                'Get output table
                da.Fill(dtVendors)

                'Parse table to only get UPDATED or INSERTED values
                For Each dr As DataRow In dtVendors.Rows
                    ' Deleted rows are skipped because their inserted values are null.
                    If dr("$action").ToString() = "UPDATE" Or dr("$action").ToString = "INSERT" Then
                        ' Items are matched on VendorId and VendorCode. An empty code matches a
                        ' stored '-'. The first matching item receives the code.
                        Dim storedCode As String = dr("VendorCode").ToString()
                        Dim SaleOrderLinesVendor = SaleOrderLineVendors.Where(Function(obj) obj.VendorId = dr("VendorId").ToString() AndAlso (If(obj.VendorCode, String.Empty) = storedCode OrElse (If(obj.VendorCode, String.Empty) = String.Empty AndAlso storedCode = "-"))).Select(Function(i) i).FirstOrDefault()
                        If Not SaleOrderLinesVendor Is Nothing Then
                            ' Writes back the stored value, so an input code left empty becomes
                            ' '-' after it is inserted.
                            SaleOrderLinesVendor.VendorCode = dr("VendorCode").ToString()
                        End If
                    End If
                Next

            Else
                ' This branch does not clear the command's parameters, because the statement uses
                ' none.
                Command.CommandText = String.Format("DELETE FROM tblOrderLineVendors WHERE OrderLineId = {0}", SaleOrderLineId)
                Command.ExecuteNonQuery()
            End If
        End If

        ' The command text is cleared on every path, including when the list is Nothing, so the
        ' next use of the command starts from an empty text.
        Command.CommandText = String.Empty

        Return SaleOrderLineVendors

    End Function

    ''' <summary>
    ''' Reads every vendor row of one order line on its own connection. Returns an empty list when
    ''' there are no rows, and returns Nothing after tracing the message when reading fails. A
    ''' failure while opening the connection propagates, because Open runs before the Try.
    ''' </summary>
    Public Function GetSaleOrderLineVendors(ByVal OrderLineId As Integer) As List(Of SaleOrderLineVendor)

        Dim conn As New SqlConnection(Me.ConnString)
        Dim sqlCommand As New SqlCommand

        Dim vendorswhereList As New List(Of SaleOrderLineVendor)

        'Vendors
        Dim qrVendors As String = String.Format(" SELECT * FROM tblOrderLineVendors WHERE OrderLineId = {0}", OrderLineId)
        Dim dr As SqlDataReader
        conn.Open()
        sqlCommand.Connection = conn
        sqlCommand.CommandText = qrVendors
        Try
            dr = sqlCommand.ExecuteReader()
            While dr.Read()
                Dim item = New SaleOrderLineVendor
                item.Id = DBManagerCommon.Cast(dr("OrderLineVendorId"), TypeCode.Int32, False)
                item.OrderLineId = DBManagerCommon.Cast(dr("OrderLineId"), TypeCode.Int32, False)
                item.VendorId = DBManagerCommon.Cast(dr("VendorId"), TypeCode.Int32, False)
                item.VendorCode = DBManagerCommon.Cast(dr("VendorCode"), TypeCode.String, False)
                item.Boxes = DBManagerCommon.Cast(dr("Boxes"), TypeCode.Int32, False)
                item.CreationDate = DBManagerCommon.Cast(dr("CreationUtcDateTime"), TypeCode.DateTime, False)
                item.DateModified = DBManagerCommon.Cast(dr("ModificationUtcDateTime"), TypeCode.DateTime, False)
                vendorswhereList.Add(item)
            End While
        Catch ex As Exception
            vendorswhereList = Nothing
            Trace.TraceError(ex.Message)
        Finally

            ' The reader is closed before the connection it reads from.
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If

            conn.Close()
            conn.Dispose()
            sqlCommand.Dispose()

        End Try

        Return vendorswhereList

    End Function
#End Region

#Region "Ecommerce Approval Status"
    ''' <summary>
    ''' Save sale order line approval status to move them forward in the workflow
    ''' </summary>
    ''' <param name="OrderLinesEcommerseApprovalStatus"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveEcommerceOrderLinesApprovalStatus(ByVal OrderLinesEcommerseApprovalStatus As List(Of OrderLineEcommerseApprovalStatus), ByVal CompanyTypeId As Integer) As DataSet

        ' The whole list is serialized as one XML document and passed as a single string
        ' parameter, so one procedure call receives every line's status.
        Dim serializer As New XmlSerializer(GetType(List(Of OrderLineEcommerseApprovalStatus)))
        Dim writter As New IO.StringWriter
        Dim ds As New DataSet
        'Comboid
        Dim dtComboId As New DataTable

        serializer.Serialize(writter, OrderLinesEcommerseApprovalStatus)
        writter.Close()
        Dim parameterXml As String = writter.ToString
        ' This single-column table collects combo ids reported by the procedure.
        dtComboId.Columns.Add("ComboId")

        Using conn As New SqlConnection(Me.ConnString)
            Try
                Dim cmd As New SqlCommand
                ' Companies of type Comercializadora use the marketer procedure, and every other
                ' company type uses the other procedure.
                cmd.CommandText = If(CompanyTypeId = CompanyType.Comercializadora, "SaveEcommerceOrderLinesApprovalStatusMarketer", "SaveEcommerseOrderLinesApprovalStatus")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Connection = conn
                Dim pXml = New SqlParameter
                pXml.ParameterName = "@OrderLinesApprovalStatus"
                pXml.Direction = ParameterDirection.Input
                pXml.Value = parameterXml
                cmd.Parameters.Add(pXml)

                If Not conn.State = System.Data.ConnectionState.Open Then conn.Open()

                ' The handler is attached before Fill, so info messages raised while the procedure
                ' runs reach SendProductToTvEvent together with the collecting table.
                AddHandler conn.InfoMessage, New SqlInfoMessageEventHandler(Function(sender, e) SendProductToTvEvent(sender, e, dtComboId))

                Dim DataAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(cmd)

                DataAdapter.Fill(ds)
                ' The combo id table is added after the tables filled from the procedure's result
                ' sets, so it is always the last table in the returned DataSet.
                ds.Tables.Add(dtComboId)
            Catch
                Throw
            Finally
                If conn.State <> System.Data.ConnectionState.Closed Then
                    conn.Close()
                End If
            End Try
        End Using

        Return ds
    End Function
    ''' <summary>
    ''' Event to Capture notify sql server Ms messages 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Function SendProductToTvEvent(sender As Object, e As SqlClient.SqlInfoMessageEventArgs, ByRef dtComboId As DataTable)

        ' Only messages that begin with the marker text are used, and the remaining text must be
        ' numeric to become a row. For example, "PRODUCT SEND TO TV 42" adds ComboId 42, while
        ' "PRODUCT SEND TO TV abc" adds nothing.
        Dim sqlErrors As String = e.Message

        ' Put the TagPrefix as the Key of your identification
        If sqlErrors.StartsWith("PRODUCT SEND TO TV ") Then

            Dim dbProducts As New JalriNo.Products.DataAccess.DBManagerProducts(Me.connectionString)
            ' Replace removes every occurrence of the marker, not only the leading one.
            Dim ComboId As String = sqlErrors.Replace("PRODUCT SEND TO TV ", String.Empty)

            If IsNumeric(ComboId) Then

                Dim drNew As DataRow = dtComboId.NewRow()

                drNew("ComboId") = ComboId

                dtComboId.Rows.Add(drNew)

            End If
        End If
    End Function
#End Region

#Region "automations"
    ''' <summary>
    ''' Runs the OrderAutoTransferOrchestrator stored procedure for one order and one line and reads
    ''' no result. The function itself returns Nothing, and any failure is rethrown.
    ''' </summary>
    Public Function RunOrderAutoTransferOrchestrator(ByVal OrderId As Integer, ByVal LineId As Integer)
        Try
            ' Using disposes the command and the connection even when the procedure fails.
            Using conn As New SqlConnection(ConnString), cmd As New SqlCommand("[dbo].[OrderAutoTransferOrchestrator]", conn)
                conn.Open()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlParameter("@OrderId", OrderId))
                cmd.Parameters.Add(New SqlParameter("@LineId", LineId))
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region


#End Region

End Class

' Reads procurement and order data from SQL Server and returns it as DataTables, a scalar code or
' a validation string. Most methods open their own SqlConnection from the inherited
' ConnectionString and run a stored procedure. GetShortFlowerOrderShipmentLinesDataTable,
' GetProductsOrderLine and GetUSDAByIntegrationCode instead build SQL text and pass it to the
' inherited GetDataTable or GetScalar. Lists of ids reach the database as one comma-joined string.
' No state is shared between calls beyond the connection string. The label code in this class
' calls GetUSDAByIntegrationCode to fill a product code placeholder.
Imports JalriNo.BusinessEntities.Common
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities.Responses
Imports JalriNo.General.DataAccess

Partial Public Class DataManagerProcurement
    Inherits DataManagerCommon

#Region "Structures"


#End Region 'Structures

#Region "Enumerations"

#End Region 'Enumerations

#Region "Purchase Orders"

    ''' <summary>
    ''' Returns shipment lines from the qryFlowerOrderShipmentLines view for a comma-separated list
    ''' of shipment ids, ordered by shipment id.
    ''' </summary>
    Public Function GetShortFlowerOrderShipmentLinesDataTable(ByVal FlowerOrderShipmentIds As String) As DataTable

        Dim Command As String
        ' Each piece is trimmed, parsed to Integer and written back, so only plain numbers reach
        ' the IN list: " 12, 7 ,003" becomes "12,7,3". A non-numeric or empty piece throws
        ' FormatException, including the single empty piece produced by an empty input string, and
        ' a null input throws before splitting.
        Dim SafeIds As String = String.Join(",", FlowerOrderShipmentIds.ToString.Split(","c).Select(Function(id) Integer.Parse(id.Trim()).ToString()))
        ' POReference was included, by accident it was replace by ProductCode, but ProductCode looks not exists in the view
        Command = " SELECT FlowerOrderShipmentId,AWBNumber," & _
                  "POTypeId,VendorId,POId,POType,PurchaseOrderId, Boxes, FullBoxes, Amount, Vendor, " & _
                  " POReference, " & _
                  " PODueDate " & _
                  " FROM qryFlowerOrderShipmentLines " & _
                  " WHERE FlowerOrderShipmentId IN (" & SafeIds & ")" & _
                  " ORDER BY FlowerOrderShipmentId ASC "

        Return GetDataTable(Command, 180)

    End Function
    ''' <summary>
    ''' Runs the same GetFlowerOrderShipmentLines procedure as GetFlowerOrderShipmentLinesDataTable,
    ''' but for one id.
    ''' </summary>
    Public Function GetSpecificFlowerOrderShipmentLinesDataTable(ByVal FlowerOrderShipmentId As Integer) As DataTable

        Using Connection As New SqlClient.SqlConnection(ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        Dim ErrorMessage As String
        Connection.Open()
        Command.Connection = Connection

        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim dtbGetFlowerOrderShipmentLines As New DataTable
        Command.CommandType = CommandType.StoredProcedure
        Command.CommandText = "GetFlowerOrderShipmentLines"
        ' The id is sent as text, so the procedure receives the same kind of value as the list
        ' version: 15 is sent as "15".
        Command.Parameters.AddWithValue("@FlowerOrderShipmentsId", FlowerOrderShipmentId.ToString)
        Adapter.SelectCommand = Command
        Adapter.Fill(dtbGetFlowerOrderShipmentLines)
        Return dtbGetFlowerOrderShipmentLines
        End Using

    End Function
    ''' <summary>
    ''' Passes the comma-separated id string to the procedure unchanged and unparsed, so any
    ''' splitting of the list is left to the procedure.
    ''' </summary>
    Public Function GetFlowerOrderShipmentLinesDataTable(ByVal FlowerOrderShipmentIds As String) As DataTable

        Using Connection As New SqlClient.SqlConnection(ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        Dim ErrorMessage As String
        Connection.Open()
        Command.Connection = Connection

        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim dtbGetFlowerOrderShipmentLines As New DataTable
        Command.CommandType = CommandType.StoredProcedure
        Command.CommandText = "GetFlowerOrderShipmentLines"
        Command.Parameters.AddWithValue("@FlowerOrderShipmentsId", FlowerOrderShipmentIds.ToString)
        Adapter.SelectCommand = Command
        Adapter.Fill(dtbGetFlowerOrderShipmentLines)
        Return dtbGetFlowerOrderShipmentLines
        End Using

    End Function

#End Region 'Purchase Orders

#Region "Customer Order Line Products"

    ''' <summary>
    ''' Returns the products on one customer order line, joined to their recipe and to the parent
    ''' line's box-level pull date and retail price.
    ''' </summary>
    Public Function GetProductsOrderLine(ByVal OrderLineId As Integer) As DataTable

        Dim sSql As String = " SELECT "

        ' The CASE maps recipe ProductId values 0 through 4 to a fixed prefix and any other value
        ' to an empty string. For example, ProductId 2 yields 'AR- '.
        sSql += " CASE WHEN tblRecipes.ProductId = 0 THEN 'BQ- ' "
        sSql += "	  WHEN tblRecipes.ProductId = 1 THEN 'BR- ' "
        sSql += "	  WHEN tblRecipes.ProductId = 2 Then 'AR- ' "
        sSql += "	  WHEN tblRecipes.ProductId = 3 THEN 'CB- ' "
        sSql += "	  WHEN tblRecipes.ProductId = 4 Then 'BK- ' "
        sSql += "	 ELSE '' END RecipeName"

        sSql += " ,OrderLineProductId "
        sSql += " ,tblOrderLinesProducts.LineId,tblOrderLinesProducts.RecipeId "
        sSql += " ,tblOrderLinesProducts.UpcName "
        sSql += " ,tblOrderLinesProducts.PullDate "
        sSql += " ,tblOrderLinesProducts.RetailPrice "
        sSql += " ,tblOrderLinesProducts.UpcNumber "
        sSql += " ,tblOrderLines.PullDateBox,tblOrderLines.RetailPriceBox"
        sSql += " FROM tblOrderLinesProducts "
        ' Inner joins drop any product whose recipe or parent order line has no matching row.
        sSql += " INNER JOIN tblRecipes On 	tblOrderLinesProducts.RecipeId = tblRecipes.RecipeId  "
        sSql += " INNER JOIN tblOrderLines On tblOrderLinesProducts.LineId = tblOrderLines.LineId "
        ' OrderLineId is an Integer, so the concatenation can only insert digits and a sign.
        sSql += " WHERE tblOrderLinesProducts.LineId = " & OrderLineId.ToString

        Return GetDataTable(sSql, 180)

    End Function

#End Region 'Customer Order Line Products



    ''' <summary>
    ''' Executes MRP Procedure
    ''' </summary>
    Public Function ExecuteMRP(ByVal parameters As String, tableIndex As Integer) As DataTable
        ' Fill loads every result set returned by MRPExecute into the DataSet, and only the one at
        ' tableIndex is returned. An index beyond the number of result sets throws.
        Using Connection As New SqlClient.SqlConnection(ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        Dim ErrorMessage As String

        ErrorMessage = ""
        Connection.Open()
        Command.Connection = Connection

        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet

        Command.CommandType = CommandType.StoredProcedure
        Command.CommandText = "MRPExecute"

        Command.Parameters.AddWithValue("@Parameters", parameters)

        Adapter.SelectCommand = Command
        Adapter.Fill(ds)

        Return ds.Tables(tableIndex)
        End Using

    End Function

    Public Function GetAppliactionsInstancesBySetting(ByVal Customers As String, ApplicationCode As String, Setting As String) As DataTable


        Dim dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cm As New SqlClient.SqlCommand
        Dim Adapter As New SqlClient.SqlDataAdapter
        Try


            cm.Connection = cn

            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "GetAppliactionsInstancesBySetting"

            cm.Parameters.AddWithValue("@Code", Customers)
            cm.Parameters.AddWithValue("@ApplicationCode", ApplicationCode)
            cm.Parameters.AddWithValue("@Setting", Setting)

            Adapter.SelectCommand = cm

            ' The connection is opened explicitly here, and the Finally block closes it whether
            ' Fill succeeds or throws.
            If cn.State() = ConnectionState.Closed Then cn.Open()
            Adapter.Fill(dt)

        Catch ex As Exception
            ' A bare Throw rethrows with the original stack trace, and the Finally block still
            ' runs first.
            Throw

        Finally
            If (cn.State() = ConnectionState.Open) Then cn.Close()
            Adapter.Dispose()
            cm.Dispose()

        End Try

        Return dt

    End Function


    Public Function GetUSDAByIntegrationCode(IntegrationCode As String) As String
        ' The code is embedded as a T-SQL string literal with single quotes doubled, so O'Neil
        ' becomes 'O''Neil'. A Nothing code is sent as ''. Convert.ToString turns a null or DBNull
        ' result into an empty string.
        Dim USDACode = Convert.ToString(GetScalar(String.Format("SELECT [dbo].[GetUSDAByIntegrationCode] ('{0}')", If(IntegrationCode, "").Replace("'", "''"))))

        Return USDACode

    End Function

    ''' <summary>
    ''' The ids are joined into one string: a list of 3, 9 and 12 becomes "3,9,12", an empty list
    ''' becomes "", and a Nothing list throws ArgumentNullException.
    ''' </summary>
    Public Function GetFlowerOrderLinesWithCostingGroup(poIds As List(Of Integer)) As DataTable
        Dim dt As DataTable = New DataTable()

        Try

            Using connection As New SqlClient.SqlConnection(ConnectionString)
                ' The nested Using blocks dispose the adapter and command and close the connection
                ' even if Fill throws.
                Using command As New SqlClient.SqlCommand("[MarginOperation].[GetFlowerOrderLinesWithCostingGroup]", connection)

                    connection.Open()


                    command.CommandType = CommandType.StoredProcedure

                    command.Parameters.Add(New SqlClient.SqlParameter("@POIds", String.Join(",", poIds)))

                    Using da = New SqlClient.SqlDataAdapter(command)
                        da.Fill(dt)
                    End Using
                End Using
            End Using


            Return dt

        Finally
            If dt IsNot Nothing Then
                dt.Dispose()

            End If
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetFlowerOrderLinesWithCostingGroup, calling the MarginOperation
    ''' vendor-code procedure for flower orders.
    ''' </summary>
    Public Function GetFlowerOrdersVendorCode(poIds As List(Of Integer)) As DataTable
        Dim dt As DataTable = New DataTable()

        Try

            Using connection As New SqlClient.SqlConnection(ConnectionString)
                Using command As New SqlClient.SqlCommand("[MarginOperation].[GetFlowerOrdersVendorCode]", connection)

                    connection.Open()


                    command.CommandType = CommandType.StoredProcedure

                    command.Parameters.Add(New SqlClient.SqlParameter("@POIds", String.Join(",", poIds)))

                    Using da = New SqlClient.SqlDataAdapter(command)
                        da.Fill(dt)
                    End Using
                End Using
            End Using


            Return dt

        Finally
            If dt IsNot Nothing Then
                dt.Dispose()

            End If
        End Try
    End Function
    ''' <summary>
    ''' Follows the same pattern as GetFlowerOrderLinesWithCostingGroup, calling the procedure for
    ''' hardgood orders.
    ''' </summary>
    Public Function GetHardgoodOrdersVendorCode(poIds As List(Of Integer)) As DataTable
        Dim dt As DataTable = New DataTable()

        Try

            Using connection As New SqlClient.SqlConnection(ConnectionString)
                Using command As New SqlClient.SqlCommand("[MarginOperation].[GetHardgoodOrdersVendorCode]", connection)

                    connection.Open()


                    command.CommandType = CommandType.StoredProcedure

                    command.Parameters.Add(New SqlClient.SqlParameter("@POIds", String.Join(",", poIds)))

                    Using da = New SqlClient.SqlDataAdapter(command)
                        da.Fill(dt)
                    End Using
                End Using
            End Using


            Return dt

        Finally
            If dt IsNot Nothing Then
                dt.Dispose()

            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the first row produced by the procedure.
    ''' </summary>
    Public Function validateflowerordertypeandprices(orderid As Integer) As String
        Try

            Using connection As New SqlClient.SqlConnection(ConnectionString)
                Using command As New SqlClient.SqlCommand("ValidateFlowerOrderTypeAndPrices", connection)
                    Using dt As New DataTable()
                        command.CommandType = CommandType.StoredProcedure
                        command.Parameters.AddWithValue("@Orderid", orderid)
                        command.Connection.Open()
                        Return command.ExecuteScalar
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Every exception, including a failure to connect, is caught and returned as
            ' String.Empty, so a caller cannot tell a failure from an empty result.
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Runs the price update for one order. Exceptions are not caught here and reach the caller,
    ''' and no value is returned.
    ''' </summary>
    Public Function UpdateFlowerOrderPrices(codes As String, orderid As Integer)
        Using connection As New SqlClient.SqlConnection(ConnectionString)
            Using command As New SqlClient.SqlCommand("UpdateFlowerOrderPrices", connection)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@Codes", codes)
                command.Parameters.AddWithValue("@Orderid", orderid)
                command.Connection.Open()
                command.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetFlowerOrderLinesWithCostingGroup, calling the costing-group
    ''' procedure for product orders.
    ''' </summary>
    Public Function GetProductOrderLinesWithCostingGroup(poIds As List(Of Integer)) As DataTable
        Dim dt As DataTable = New DataTable()

        Try

            Using connection As New SqlClient.SqlConnection(ConnectionString)
                Using command As New SqlClient.SqlCommand("[MarginOperation].[GetProductOrderLinesWithCostingGroup]", connection)

                    connection.Open()


                    command.CommandType = CommandType.StoredProcedure

                    command.Parameters.Add(New SqlClient.SqlParameter("@POIds", String.Join(",", poIds)))

                    Using da = New SqlClient.SqlDataAdapter(command)
                        da.Fill(dt)
                    End Using
                End Using
            End Using


            Return dt

        Finally
            If dt IsNot Nothing Then
                dt.Dispose()

            End If
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetFlowerOrderLinesWithCostingGroup, calling the costing-group
    ''' procedure for hardgood orders.
    ''' </summary>
    Public Function GetHardgoodOrderLinesWithCostingGroup(poIds As List(Of Integer)) As DataTable
        Dim dt As DataTable = New DataTable()

        Try

            Using connection As New SqlClient.SqlConnection(ConnectionString)
                Using command As New SqlClient.SqlCommand("[MarginOperation].[GetHardgoodOrderLinesWithCostingGroup]", connection)

                    connection.Open()


                    command.CommandType = CommandType.StoredProcedure

                    command.Parameters.Add(New SqlClient.SqlParameter("@POIds", String.Join(",", poIds)))

                    Using da = New SqlClient.SqlDataAdapter(command)
                        da.Fill(dt)
                    End Using
                End Using
            End Using


            Return dt

        Finally
            If dt IsNot Nothing Then
                dt.Dispose()

            End If
        End Try
    End Function

End Class

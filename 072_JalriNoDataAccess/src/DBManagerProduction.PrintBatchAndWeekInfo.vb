' Runs production-side SQL Server queries for planning order lines, print-batch shipping labels,
' the weekly calendar and work order status. Each function opens its own SqlConnection from
' ConnString, runs one or two statements, and closes the connection in Finally. The functions
' share no state and have no required call order. Any database or parsing error is rethrown to the
' caller after cleanup, so the Boolean and status results only describe queries that completed.
Imports System.Data.SqlClient
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports System.Data.Common
Imports JalriNo.Enums
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports GalviNor.Core
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess

Partial Public Class DBManagerProduction
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' Finds the planning order for DatePlanned, then writes Value into InfoUp of the matching
    ''' order line within that order. It returns True only after the update runs, because every
    ''' failure is rethrown.
    ''' </summary>
    Public Function UpdateProductionPlanningOrderLineInfo(ByVal OrderLineId As Integer, ByVal DatePlanned As String, ByVal Value As String)

        Dim connection As New SqlClient.SqlConnection(ConnString)
        Dim command As New SqlClient.SqlCommand
        Dim Success As Boolean = False

        connection.Open()
        command.Connection = connection

        Try
            'Getting PP-Id
            command.CommandText = "" + _
            " SELECT ProductionPlanningOrderId FROM tblProductionPlanningOrders WHERE DatePlanned = convert(varchar(10), cast(" + FormatSQLString(DatePlanned) + " as date), 101)"
            ' When no planning order exists for the date, ExecuteScalar returns Nothing and
            ' Integer.Parse throws, so the update never runs. Style 101 turns the date into
            ' month/day/year text, so DatePlanned must match that text form.
            Dim ProductionPlanningOrderId As Integer = Integer.Parse(command.ExecuteScalar)

            command.CommandText = "" + _
           " UPDATE tblProductionPlanningOrderLines SET InfoUp = " + FormatSQLString(Value)

            ' Keying on both ids limits the update to this line within the single planning order
            ' found above.
            command.CommandText += " WHERE OrderLineId = " + FormatSQLString(OrderLineId)
            command.CommandText += " AND ProductionPlanningOrderId = " + FormatSQLString(ProductionPlanningOrderId)

            command.ExecuteNonQuery()
            Success = True

        Catch ex As Exception
            Success = False
            Throw ex
        Finally
            connection.Close()
            command.Dispose()
        End Try

        Return Success

    End Function

    ''' <summary>
    ''' Returns True when all listed order lines agree on AllowPrintBatchShippingLabel, with NULL
    ''' counted as 0. OrderLineIds is a comma-separated list of integers. An empty or non-numeric
    ''' item makes Integer.Parse throw before any query runs.
    ''' </summary>
    Public Function ValidatePrintBatchByCustomer(ByVal OrderLineIds As String) As Boolean
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Success As Boolean = True
        Dim sQuery As Object = String.Empty

        Connection.Open()
        Command.Connection = Connection

        Try
            Dim LineIdParams As New List(Of String)
            For Each LineId As String In OrderLineIds.Split(","c)
                ' Names are numbered by position, giving @LineId0, @LineId1 and so on, so each id
                ' gets its own parameter.
                Dim ParamName As String = "@LineId" & LineIdParams.Count
                Command.Parameters.AddWithValue(ParamName, Integer.Parse(LineId.Trim))
                LineIdParams.Add(ParamName)
            Next

            sQuery = ";WITH AllowPrintBatchShippingLabel AS("
            ' GROUP BY keeps NULL and 0 as separate groups, and DISTINCT over ISNULL then merges
            ' them. Mixed NULL and 0 lines therefore count as one value.
            sQuery = sQuery + "   SELECT DISTINCT ISNULL(AllowPrintBatchShippingLabel, 0) AS AllowPrintBatchShippingLabel"
            sQuery = sQuery + "   FROM qryOrderLinesAndWorkOrderLines"
            sQuery = sQuery + String.Format("  WHERE LineId IN({0})", String.Join(",", LineIdParams))
            sQuery = sQuery + "   GROUP BY AllowPrintBatchShippingLabel) "

            sQuery = sQuery + "SELECT COUNT(*) FROM AllowPrintBatchShippingLabel"

            Command.CommandText = sQuery

            Dim AllowExecutePrintBatch As Integer = Integer.Parse(Command.ExecuteScalar)

            ' For lines flagged 1, 1 and 0, the CTE holds two rows, the count is 2 and the result
            ' is False. If no line matches, the count is 0 and the result is True.
            Success = If(AllowExecutePrintBatch > 1, False, True)

        Catch ex As Exception
            Success = False
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Counts distinct customers who allow print-batch labels, following work order lines to order
    ''' lines, orders and customers. For example, a work order whose lines come from two flagged
    ''' customers gives 2 and returns True. A work order with no lines or no flagged customer gives
    ''' 0 and returns False.
    ''' </summary>
    Public Function WorkOrderCustomerHasPrintBatch(ByVal WorkOrderId As Integer) As Boolean
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Success As Boolean = True
        Dim sQuery As Object = String.Empty

        Connection.Open()
        Command.Connection = Connection

        Try
            sQuery = "SELECT COUNT(DISTINCT tblCustomers.CustomerId) AS CustomerPrintBatch "
            sQuery = sQuery + "FROM tblProductionWorkOrders "
            sQuery = sQuery + "INNER JOIN tblProductionWorkOrderLines ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderId "
            sQuery = sQuery + "INNER JOIN tblOrderLines ON tblOrderLines.LineId = tblProductionWorkOrderLines.OrderLineId "
            sQuery = sQuery + "INNER JOIN tblOrders ON tblOrders.OrderId = tblOrderLines.OrderId "
            sQuery = sQuery + "INNER JOIN tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId "
            sQuery = sQuery + String.Format("WHERE tblProductionWorkOrders.ProductionWorkOrderId = {0} ", WorkOrderId.ToString)
            sQuery = sQuery + "AND tblCustomers.AllowPrintBatchShippingLabel = 1 "

            Command.CommandText = sQuery
            Dim CustomerPrintBatch As Integer = Integer.Parse(Command.ExecuteScalar)
            Success = If(CustomerPrintBatch > 0, True, False)
        Catch ex As Exception
            Success = False
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Returns every calendar row whose DateFrom to DateTo range contains today's date, newest
    ''' DateFrom first. The table is empty when no week covers today. Fill opens and closes the
    ''' connection itself.
    ''' </summary>
    Public Function GetWeekInfo() As DataTable
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand("select * from tblWeeklyCalendar where DateFrom <= @Date AND DateTo >= @Date order by DateFrom DESC;", Connection)
        Command.Parameters.AddWithValue("@Date", Date.Now.Date)

        Dim Table As New DataTable
        Dim Adapter As New SqlClient.SqlDataAdapter(Command)

        Adapter.Fill(Table)

        Return Table
    End Function

    ''' <summary>
    ''' Runs the GetPOLocated stored procedure for one work order. The returned columns are whatever
    ''' that procedure selects.
    ''' </summary>
    Public Function GetPOLocated(ByVal ProductionWorkOrderid As Integer) As DataTable
        Dim table As New DataTable
        Dim Adapter As New SqlDataAdapter
        Dim table2 As New DataTable

        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand

        Connection.Open()
        Command.Connection = Connection

        Try
            Command.CommandText = "GetPOLocated"
            Command.CommandType = CommandType.StoredProcedure
            Command.Parameters.AddWithValue("@ProductionWorkOrderId", ProductionWorkOrderid)
            Adapter.SelectCommand = Command
            Adapter.Fill(table)
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return table
    End Function

    ''' <summary>
    ''' Returns one of three strings: "Valid WO." while DateFinished is NULL, "Error: Work Order
    ''' finished." once it has a value, and "Error: Invalid work order." when no row matches the id.
    ''' </summary>
    Public Function ValidateExistingWorkOrderById(ByVal ProductionWorkOrderId As Integer) As String
        Dim Success As String
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim Command As New SqlClient.SqlCommand
        Dim table As New DataTable
        Dim sQuery As String

        sQuery = String.Format("SELECT ProductionWorkOrderId,DateFinished FROM tblProductionWorkOrders WHERE  ProductionWorkOrderId = {0}", ProductionWorkOrderId)
        Command.CommandText = sQuery
        Command.CommandType = CommandType.Text
        Command.Connection = Connection

        Try
            ' The connection is opened explicitly here, so Fill leaves it open, and the Finally
            ' block closes it.
            If Connection.State = ConnectionState.Closed Then
                Connection.Open()
            End If

            Adapter.SelectCommand = Command
            Adapter.Fill(table)
            If table.Rows.Count > 0 Then
                ' Each row overwrites Success, so if the id ever matched several rows, the last
                ' row would decide the result.
                For Each dr As DataRow In table.Rows
                    If dr("DateFinished") Is DBNull.Value Then
                        Success = "Valid WO."
                    Else
                        Success = "Error: Work Order finished."
                    End If

                Next
            Else
                Success = "Error: Invalid work order."
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return Success
    End Function

End Class

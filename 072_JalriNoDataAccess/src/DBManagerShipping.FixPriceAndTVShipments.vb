' Reads and writes shipment data for fixed-price files and TV-driven shipments by building SQL
' text and running it either through the inherited GetDataTable and GetScalar helpers or through
' its own SqlCommand. Comma-separated id strings are passed through ToIdList before being placed
' in IN lists, and a single AWB value is quoted with its apostrophes doubled.
' CreateShipmentsFromTV, SynchronizeShipmentWFTV and the list overload of SaveImporterShipmentLine
' each open one connection and transaction and share one command with the per-row save methods.
' They commit after the last row and roll back on any exception. The single-line
' SaveImporterShipmentLine starts its own transaction only when no command is passed in, so a
' caller that shares its command keeps control of the commit.
#Region "Imports"
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Common.Enums
Imports GalviNor.Tools.Common
#End Region

Partial Public Class DBManagerShipping
    Inherits DBManagerCommon


    ''' <summary>
    ''' Each part is parsed as a Long and written back with invariant culture, so the list holds
    ''' only integers. Example: " 12, 007,3" gives "12,7,3". An empty or non-numeric part throws
    ''' FormatException, and a value outside the Long range throws OverflowException.
    ''' </summary>
    ''' <summary>
    ''' Returns the fixed-price file rows for the given shipments. An empty AWB means no AWB
    ''' filter.
    ''' </summary>
    Public Function GetFixPriceFile(ByVal OrderShipmentIds As String, Optional ByVal AWB As String = "") As DataTable
        Dim query As String = ""
        OrderShipmentIds = ToIdList(OrderShipmentIds)
        query = "SELECT "
        ' RecordNo is the row's position by AWB, left-padded with zeros to six characters. For
        ' example, row 12 has a length of 2, so REPLICATE adds four zeros and the result is
        ' "000012".
        query = query & "REPLICATE('0',6- LEN(CAST(ROW_NUMBER() OVER (ORDER BY AWB) AS VARCHAR))) + CAST(ROW_NUMBER() OVER (ORDER BY AWB) AS VARCHAR) AS RecordNo, "
        ' TotalRecords pads the row count of the same filtered set to six characters, so 153 rows
        ' give "000153". The count subquery appears twice, once inside LEN and once as the value.
        ' The AWB filter is therefore appended to both copies and to the outer WHERE, which keeps
        ' all three in agreement.
        query = query & "REPLICATE('0',6- LEN(CAST((SELECT count(*) FROM qryFixPriceFile WHERE OrderShipmentId IN ( " & OrderShipmentIds.ToString & ") "
        ' An empty AWB adds no filter. Otherwise the apostrophes are doubled so the value stays
        ' inside its SQL literal.
        If AWB <> "" Then
            query = query & " AND AWB = '" & AWB.Replace("'", "''") & "'"
        End If
        query = query & " ) AS VARCHAR))) + CAST((SELECT count(*) FROM qryFixPriceFile WHERE OrderShipmentId IN(" & OrderShipmentIds.ToString & ") "
        If AWB <> "" Then
            query = query & " AND AWB = '" & AWB.Replace("'", "''") & "'"
        End If
        query = query & ") AS VARCHAR) AS TotalRecords, "
        ' The "*" follows the two computed columns, so every column of qryFixPriceFile comes after
        ' RecordNo and TotalRecords.
        query = query & " * FROM qryFixPriceFile WHERE OrderShipmentId IN (" & OrderShipmentIds.ToString & ")"
        If AWB <> "" Then
            query = query & " AND AWB = '" & AWB.Replace("'", "''") & "'"
        End If
        Return GetDataTable(query)
    End Function

    ''' <summary>
    ''' Stamps the database server's current time on every listed shipment. Any failure is rethrown,
    ''' so the method either returns True or raises an exception and never returns False.
    ''' </summary>
    Public Function UpdateFixPriceLasCreationDate(ByVal OrderShipmentIds As String) As Boolean
        Dim ConnectionObject As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim query As String = ""
        Dim IsOk As Boolean = False
        ConnectionObject.Open()
        Cmd.Connection = ConnectionObject
        Cmd.CommandType = CommandType.Text
        Try
            'Update the Fix Price Create last Date
            query = "UPDATE tblOrderShipments SET FixPriceLastCreationDate = GETDATE() WHERE OrderShipmentId IN(" & ToIdList(OrderShipmentIds) & ")"
            Cmd.CommandText = query
            Cmd.ExecuteNonQuery()
            IsOk = True
        Catch ex As Exception
            Throw ex
        Finally
            ' The Finally releases the connection and command whether or not the UPDATE succeeded.
            ConnectionObject.Close()
            Cmd.Dispose()
            ConnectionObject.Dispose()
        End Try
        Return IsOk
    End Function


    ''' <summary>
    ''' Creates one unnamed shipment per date inside a single transaction and returns False after
    ''' rolling back if any save fails, so either all shipments are created or none are. An empty
    ''' list commits nothing and returns True.
    ''' </summary>
    Public Function CreateShipmentsFromTV(ByVal ShipmentsDates As List(Of DateTime)) As Boolean
        Dim success As Boolean = True
        Dim order As New ThinOrderShipment
        Dim _connection As New SqlConnection(ConnString)
        Dim _trans As SqlTransaction
        Dim _cmd As New SqlCommand
        Try
            _connection = New SqlConnection(ConnString)
            _cmd = New SqlCommand
            _connection.Open()
            _trans = _connection.BeginTransaction()
            _cmd.Connection = _connection
            _cmd.CommandType = CommandType.Text
            _cmd.Transaction = _trans
            ' The timeout of 300 seconds applies to each statement run on the shared command
            ' during the batch.
            _cmd.CommandTimeout = 300
            For Each it As DateTime In ShipmentsDates
                order = New ThinOrderShipment
                order.ShipmentDate = it
                order.Name = ""
                ' The shared command carries _trans, so every statement SaveOrderShipment runs on
                ' it takes part in the same commit or rollback.
                SaveOrderShipment(order, _cmd)
            Next
            _trans.Commit()
        Catch ex As Exception
            ' _trans is still Nothing if Open or BeginTransaction failed, and this check keeps
            ' Rollback from being called on Nothing.
            If _trans IsNot Nothing Then _trans.Rollback()
            success = False
        Finally
            _connection.Close()
            _connection.Dispose()
            _cmd.Dispose()
        End Try
        Return success
    End Function


    ''' <summary>
    ''' Resets Boxes and FullBoxes to zero on all lines of shipments dated from seven days before
    ''' today through sixty days after, then saves each given line on the same command and
    ''' transaction. If today is day D, lines of shipments from D-7 through D+60 are reset. Any such
    ''' line absent from the input list keeps zero boxes after the commit.
    ''' </summary>
    Public Function SynchronizeShipmentWFTV(ByVal OrderShipmentLines As List(Of ThinOrderShipmentLine)) As Boolean
        Dim success As Boolean = True
        Dim _connection As New SqlConnection(ConnString)
        Dim _trans As SqlTransaction
        Dim _cmd As New SqlCommand
        Dim Query As String = ""
        Dim DateFrom As Date = Date.Now.Date
        Dim DateTo As Date = Date.Now.Date
        DateFrom = DateFrom.AddDays(-7)
        DateTo = DateTo.AddDays(60)
        Try
            _connection = New SqlConnection(ConnString)
            _cmd = New SqlCommand
            _connection.Open()
            _trans = _connection.BeginTransaction()
            _cmd.Connection = _connection
            _cmd.CommandType = CommandType.Text
            _cmd.Transaction = _trans
            _cmd.CommandTimeout = 300
            Query = "UPDATE tblOrderShipmentLines SET Boxes= 0, FullBoxes = 0 WHERE OrderShipmentId IN ("
            ' Formatting with yyyyMMdd under the invariant culture gives a date literal that SQL
            ' Server reads the same way regardless of the current culture or its language setting.
            Query = Query & "SELECT OrderShipmentId FROM tblOrderShipments WHERE ShipmentDate BETWEEN '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59')"
            _cmd.CommandText = Query
            _cmd.ExecuteNonQuery()
            For Each it As ThinOrderShipmentLine In OrderShipmentLines
                SaveOrderShipmentLine(it, _cmd, True)
            Next
            _trans.Commit()
        Catch ex As Exception
            If _trans IsNot Nothing Then _trans.Rollback()
            success = False
        Finally
            _connection.Close()
            _connection.Dispose()
            _cmd.Dispose()
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Returns each distinct account number and customer group of the customers whose orders have
    ''' lines on the given shipment.
    ''' </summary>
    Public Function GetOrderShipmentOrdersCustomers(ByVal OrderShipmentId As Integer) As DataTable
        Dim query As String = ""
        query = "SELECT DISTINCT tblCustomers.AccountNumber, tblCustomers.CustomerGroupId FROM tblOrderShipmentLines  " &
                " INNER JOIN tblOrderLines ON tblOrderShipmentLines.OrderLineId = tblOrderLines.LineId  " &
                "INNER JOIN tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId " &
                "INNER JOIN tblCustomers ON  tblOrders.CustomerId = tblCustomers.CustomerId " &
                " WHERE tblOrderShipmentLines.OrderShipmentId = " & OrderShipmentId.ToString
        Return GetDataTable(query)
    End Function
    ''' <summary>
    ''' Returns the distinct customer groups of the customers linked through qryLinesShipmentByOrder
    ''' to the given orders.
    ''' </summary>
    Public Function GetOrderShipmenteOrdersByCustomerGroup(ByVal OrderIds As String) As DataTable
        Dim GetQueryCustomerGroupId As String = String.Empty

        GetQueryCustomerGroupId = " SELECT DISTINCT Tv2.CustomerGroupId " &
            " FROM [dbo].[qryLinesShipmentByOrder] Tv1 " &
            " INNER JOIN tblCustomers Tv2 ON Tv1.CustomerId = Tv2.CustomerId " &
            " WHERE Tv1.OrderId IN(" & ToIdList(OrderIds) & ")"
        Return GetDataTable(GetQueryCustomerGroupId)
    End Function

    ''' <summary>
    ''' Follows the shipment through its lines to a customer and returns one CustomerGroupId. TOP 1
    ''' has no ORDER BY, so when the lines lead to several groups, which one is returned is left to
    ''' the server. The id is compared with "=", so the string must hold exactly one id.
    ''' </summary>
    Public Function GetCustomerGroupId(ByVal OrderShipmentId As String) As Integer?
        Dim GetQueryCustomerGroupId As String = String.Empty

        GetQueryCustomerGroupId = " SELECT TOP 1 CustomerGroupId FROM tblOrderShipments"
        GetQueryCustomerGroupId &= " INNER JOIN tblOrderShipmentLines ON tblOrderShipments.OrderShipmentId = tblOrderShipmentLines.OrderShipmentId"
        GetQueryCustomerGroupId &= " INNER JOIN [dbo].[qryLinesShipmentByOrder] ON tblOrderShipmentLines.OrderLineId = [dbo].[qryLinesShipmentByOrder].LineId "
        GetQueryCustomerGroupId &= " INNER JOIN tblCustomers ON [dbo].[qryLinesShipmentByOrder].CustomerId = TblCustomers.CustomerId "
        GetQueryCustomerGroupId &= " WHERE tblOrderShipments.OrderShipmentId = " & ToIdList(OrderShipmentId.Trim())

        Return DirectCast(GetScalar(GetQueryCustomerGroupId), Integer?)
    End Function

    ''' <summary>
    ''' Builds the IN list by hand, so [4, 9] becomes "4,9," and then "4,9" after TrimEnd. String
    ''' concatenation treats the initial Nothing as an empty string. An empty list returns a
    ''' DataTable without columns and runs no query, which avoids an invalid empty IN().
    ''' </summary>
    Public Function GetOrderLinesCustomers(ByVal OrderLineIds As List(Of Integer)) As DataTable
        Dim query As String = ""
        Dim OrderLinesIds As String


        If OrderLineIds.Count > 0 Then
            For Each element As Integer In OrderLineIds
                OrderLinesIds += element.ToString + ","
            Next
            OrderLinesIds = OrderLinesIds.TrimEnd(",".ToCharArray())

            query = "SELECT DISTINCT AccountNumber " &
            "FROM tblOrderLines " &
            "INNER JOIN tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId " &
            "INNER JOIN tblCustomers ON  tblOrders.CustomerId = tblCustomers.CustomerId " &
            " WHERE tblOrderLines.LineId IN(" & OrderLinesIds & ")"
            Return GetDataTable(query)
        Else
            Return New DataTable
        End If

    End Function

    ''' <summary>
    ''' Saves every line in one transaction and returns the saved copies in input order, or Nothing
    ''' after a rollback if any line fails. Passing Cmd makes the single-line overload skip its own
    ''' transaction.
    ''' </summary>
    Public Function SaveImporterShipmentLine(ByVal ImporterShipmentLines As List(Of ImporterShipmentLine)) As List(Of ImporterShipmentLine)

        Dim ConnectionObject As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim SavedLines As New List(Of ImporterShipmentLine)

        Try

            ConnectionObject.Open()
            Cmd.Connection = ConnectionObject
            Dim MyTransaction As SqlTransaction = Cmd.Connection.BeginTransaction()
            Cmd.Transaction = MyTransaction

            For Each ImporterShipmentLine As ImporterShipmentLine In ImporterShipmentLines

                SavedLines.Add(SaveImporterShipmentLine(ImporterShipmentLine, Cmd))

            Next

            Cmd.Transaction.Commit()

        Catch ex As Exception

            If Cmd.Transaction IsNot Nothing Then Cmd.Transaction.Rollback()

            ' The Finally block still runs after this Return and releases the connection and
            ' command.
            Return Nothing
        Finally
            ConnectionObject.Close()
            ConnectionObject.Dispose()
            Cmd.Dispose()
        End Try

        Return SavedLines

    End Function

    ''' <summary>
    ''' Works on a DeepClone, so the caller's object is left unchanged and the new id appears only
    ''' on the returned copy. An Id of -1 selects an INSERT with the next id taken through the same
    ''' command. DateCreate is set only on insert, from the database function applied to the UTC
    ''' time, and an update leaves it untouched.
    ''' </summary>
    Public Function SaveImporterShipmentLine(ByVal ImporterShipmentLine As ImporterShipmentLine, Optional ByVal Command As SqlCommand = Nothing) As ImporterShipmentLine
        Dim UseLocalTransaction As Boolean
        If Command Is Nothing Then
            UseLocalTransaction = True
            Command = New SqlCommand
            Command.Connection = New SqlConnection(ConnString)
            Command.Connection.Open()
            Command.Transaction = Command.Connection.BeginTransaction
        Else : UseLocalTransaction = False
        End If
        ImporterShipmentLine = CType(ImporterShipmentLine.DeepClone(), ImporterShipmentLine)

        Try
            If (ImporterShipmentLine.Id = -1) Then
                ImporterShipmentLine.Id = CInt(GetNextID("tblImporterShipmentLines", "ImporterShipmentLineId", Command))
                Command.CommandText = "INSERT INTO tblImporterShipmentLines ( ImporterShipmentLineId,TVShipmentLineId,OrderLineId,DateCreate) " _
                                    + "VALUES (" _
                                    + FormatSQLString(ImporterShipmentLine.Id) + ", " _
                                    + FormatSQLString(ImporterShipmentLine.TVShipmentLineId) + ", " _
                                    + FormatSQLString(ImporterShipmentLine.OrderLineId) + ", " _
                                    + "[dbo].[GetDateApplyingOffsetTimeZone](GetUtcDate()) " + ")"
            Else
                Command.CommandText = "UPDATE tblImporterShipmentLines SET " _
                                    + " TVShipmentLineId = " + FormatSQLString(ImporterShipmentLine.TVShipmentLineId) + ", " _
                                    + " OrderLineId = " + FormatSQLString(ImporterShipmentLine.OrderLineId) _
                                    + " WHERE ImporterShipmentLineId = " + FormatSQLString(ImporterShipmentLine.Id)
            End If
            Command.ExecuteNonQuery()
            If UseLocalTransaction Then Command.Transaction.Commit()

        Catch ex As Exception
            If UseLocalTransaction Then
                Command.Transaction.Rollback()
            End If
            ' Rethrowing lets a caller that shares the command, such as the list overload, roll
            ' back the whole batch.
            Throw ex
        Finally
            ' Only the objects created here are closed and disposed. A command passed in by the
            ' caller stays open along with its transaction.
            If UseLocalTransaction Then
                If Command.Connection.State <> ConnectionState.Closed Then Command.Connection.Close()
                If Command.Transaction IsNot Nothing Then Command.Transaction.Dispose()
                Command.Connection.Dispose()
                Command.Dispose()
            End If
        End Try
        Return ImporterShipmentLine
    End Function

End Class

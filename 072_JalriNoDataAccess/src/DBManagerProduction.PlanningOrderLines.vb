' Partial DBManagerProduction data-access code for production work order and production planning
' order lines, all against SQL Server through ADO.NET. It checks how many boxes are still free for
' each work order line, filters planning lines whose central status forbids changes, saves
' planning lines in bulk through a stored procedure, and runs the automatic planning procedure for
' one order line. It also deletes a planning line in one transaction, rebalancing the remaining
' lines, and substitutes flower attributes in bulk. Most queries read company type and production
' settings first, and the multi-step methods share one connection and command so each step runs
' inside the same transaction.
Imports JalriNo.Common.BusinessEntities
Imports GalviNor.Core.SqlClient

Imports System.Data
Imports System.Data.SqlClient

Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities

Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Integration.Core.Helpers

Imports GalviNor.Core.Win.DataAccess

Partial Public Class DBManagerProduction
    Inherits DBManagerCommon

#Region "Functions"
    ''' <summary>
    ''' Returns the sale order line Ids of the work order lines that ask for more boxes than are
    ''' available. The production setting AllowAutomaticPlannedDates chooses how availability is
    ''' computed for every line of the work order. An empty Lines collection gives an empty list.
    ''' </summary>
    Public Function GetLineIdsBoxesNotAvailable(SavedProductionWorkOrder As ProductionWorkOrder) As List(Of String)
        Dim lineIds As New List(Of String)
        Dim query As String = ""
        Dim boxesAvailable As Integer = 0

        Dim dbm As New DBManagerSettings(ConnString)

        Dim ProductionSettingsDR As DataRow = dbm.GetProductionSettings
        Dim blAllowAutomaticPlannedDates As Boolean = CType(ProductionSettingsDR("AllowAutomaticPlannedDates"), Boolean)


        For Each line As ProductionWorkOrderLine In SavedProductionWorkOrder.Lines

            ' Manual mode takes the order line's Boxes minus the BoxesToProduce already booked on
            ' tblProductionWorkorderLines for that order line. A saved line (Id other than -1)
            ' leaves its own row out of the sum, so it is not counted against itself. Example:
            ' Boxes 10, other lines booked 6, so 4 are available. A line asking for 5 is flagged.
            If blAllowAutomaticPlannedDates = False Then
                If line.Id <> -1 Then
                    query = "SELECT (Boxes - (SELECT ISNULL(SUM(BoxesToProduce),0) FROM tblProductionWorkorderLines WHERE OrderLineId = " & line.SaleOrderLine.Id.ToString & " AND ProductionworkOrderLineId <> " & line.Id.ToString & " )) AS BoxesAvailable FROM tblOrderLines WHERE LineId = " & line.SaleOrderLine.Id.ToString

                Else
                    query = "SELECT (Boxes - (SELECT ISNULL(SUM(BoxesToProduce),0) FROM tblProductionWorkorderLines WHERE OrderLineId = " & line.SaleOrderLine.Id.ToString & " )) AS BoxesAvailable FROM tblOrderLines WHERE LineId = " & line.SaleOrderLine.Id.ToString
                End If

            Else
                ' Automatic mode uses dbo.GetBoxesPendingWO. For a saved line it adds the Boxes
                ' already stored for that line's BOM row in tblProductionWorkOrderBoms. A new line
                ' (Id -1) is compared against the function's result alone.
                If line.Id <> -1 Then
                    query = "SELECT dbo.GetBoxesPendingWO (" & line.ProgrammingId.ToString & ", " & line.BomLineId.ToString & ") + Boxes "
                    query = query & " FROM tblProductionWorkOrderBoms "
                    query = query & " WHERE tblProductionWorkOrderBoms.BomLineId = ISNULL(" & line.BomLineId.ToString & ", 0) "
                    query = query & " And tblProductionWorkOrderBoms.ProgrammingId = " & line.ProgrammingId.ToString
                    query = query & " And tblProductionWorkOrderBoms.WorkOrderLineId = " & line.Id.ToString
                Else
                    query = "SELECT dbo.GetBoxesPendingWO (" & line.ProgrammingId.ToString & ", " & line.BomLineId.ToString & ") "
                End If

            End If


            ' Strictly fewer available boxes than BoxesToProduce flags the line. An exact match
            ' passes. The Integer Id is converted implicitly to String when it is added to the
            ' list.
            boxesAvailable = CType(GetScalar(query), Integer)
            If boxesAvailable < line.BoxesToProduce Then

                lineIds.Add(line.SaleOrderLine.Id)
            End If

        Next
        Return lineIds
    End Function
    ''' <summary>
    ''' Copies into a fresh table, shaped by GetDataTableStructure, only the planning lines whose
    ''' central status still allows changes. The input must carry all eleven columns copied below. A
    ''' missing one makes the DataRow indexer throw, and the exception is rethrown after the
    ''' connection closes.
    ''' </summary>
    Protected Function ValidateProductionPlanningOrderLinesCentralStatus(dtProductionPlanningOrderLines As DataTable) As DataTable
        Dim Conn As New SqlConnection(connectionString)
        Dim cmd As New SqlCommand
        Dim Status As Boolean = False
        Dim dtProductionPlanningOrderLinesValidated As New DataTable
        ' The result starts from a new empty structure, so the caller's table is never modified
        ' here.
        dtProductionPlanningOrderLinesValidated = GetDataTableStructure()

        Dim query As String
        Dim GlobalId As Guid?
        Dim RequestStatus As Integer?
        Dim Id As Integer
        Dim ConfirmationDate As DateTime?

        Conn.Open()
        cmd.Connection = Conn
        Try
            Dim rowInserted As Boolean = True

            For Each drProductionPlanningOrdeLine As DataRow In dtProductionPlanningOrderLines.Rows

                rowInserted = True
                query = ""
                Id = CType(drProductionPlanningOrdeLine("Id"), Integer)
                query = " SELECT GlobalId FROM tblProductionPlanningOrderLines WHERE ProductionPlanningOrderLineId = " & Id.ToString
                cmd.CommandText = query
                ' A NULL GlobalId comes back from ExecuteScalar as DBNull, which CType cannot turn
                ' into Guid?. The catch maps that case, and a failed lookup, to Nothing. A missing
                ' row gives Nothing directly.
                Try
                    GlobalId = CType(cmd.ExecuteScalar, Guid?)
                Catch ex As Exception
                    GlobalId = Nothing
                End Try
                ' Lines without a GlobalId are always kept. With one, the request status is
                ' checked first.
                If GlobalId IsNot Nothing Then
                    query = " SELECT RequestStatus FROM tblOrderLineStatuses WHERE GlobalId = " + FormatSQLString(GlobalId.ToString())
                    cmd.CommandText = query
                    RequestStatus = CType(cmd.ExecuteScalar, Integer?)
                    If RequestStatus IsNot Nothing Then
                        ' Request status 4, 5 or 6 drops the line. Any other status keeps it,
                        ' without looking at shipments.
                        If RequestStatus.ToString = "4" Or RequestStatus.ToString = "5" Or RequestStatus.ToString = "6" Then
                            rowInserted = False
                        End If
                    Else
                        ' Only when no request status row exists is the shipment status consulted.
                        ' Any ConfirmationDate there drops the line.
                        query = " SELECT ConfirmationDate FROM tblOrderLineShipmentStatuses WHERE GlobalId = " + FormatSQLString(GlobalId.ToString())
                        cmd.CommandText = query
                        ConfirmationDate = CType(cmd.ExecuteScalar, DateTime?)
                        If ConfirmationDate IsNot Nothing Then
                            rowInserted = False
                        End If
                    End If
                Else
                    rowInserted = True
                End If
                ' The kept row copies each column by name, so the output column order is set by
                ' GetDataTableStructure, not by the input table.
                If rowInserted Then
                    Dim drNew As DataRow
                    drNew = dtProductionPlanningOrderLinesValidated.NewRow
                    drNew("Id") = drProductionPlanningOrdeLine("Id")
                    drNew("OrderLineId") = drProductionPlanningOrdeLine("OrderLineId")
                    drNew("ProductionPlanningOrderId") = drProductionPlanningOrdeLine("ProductionPlanningOrderId")
                    drNew("Units") = drProductionPlanningOrdeLine("Units")
                    drNew("Boxes") = drProductionPlanningOrdeLine("Boxes")
                    drNew("CreatedBy") = drProductionPlanningOrdeLine("CreatedBy")
                    drNew("Index") = drProductionPlanningOrdeLine("Index")
                    drNew("Status") = drProductionPlanningOrdeLine("Status")
                    drNew("DatePlanned") = drProductionPlanningOrdeLine("DatePlanned")
                    drNew("ScenarioId") = drProductionPlanningOrdeLine("ScenarioId")
                    drNew("FieldChanged") = drProductionPlanningOrdeLine("FieldChanged")
                    dtProductionPlanningOrderLinesValidated.Rows.Add(drNew)
                End If
            Next
        Catch ex As Exception
            Status = False
            Throw ex
        Finally
            Conn.Close()
            cmd.Dispose()
        End Try

        Return dtProductionPlanningOrderLinesValidated
    End Function
    ''' <summary>
    ''' Builds the empty eleven-column table used for validated planning lines. Every column allows
    ''' DBNull. CreatedBy and DatePlanned are strings and the rest are Int32. The order of
    ''' Columns.Add calls fixes the column order. A table-valued parameter matches columns by
    ''' position, so that order must stay in step with the table type
    ''' SaveProductionPlanningOrderLines receives.
    ''' </summary>
    Protected Function GetDataTableStructure() As DataTable
        Dim dtProductionPlanningOrderLine As New DataTable
        'Column Id
        Dim col1Code As New DataColumn()
        col1Code.ColumnName = "Id"
        col1Code.DataType = Type.GetType("System.Int32")
        col1Code.AllowDBNull = True
        col1Code.DefaultValue = Nothing
        dtProductionPlanningOrderLine.Columns.Add(col1Code)
        'Column OrderLineId
        Dim col2Code As New DataColumn()
        col2Code.ColumnName = "OrderLineId"
        col2Code.DataType = Type.GetType("System.Int32")
        col2Code.AllowDBNull = True
        col2Code.DefaultValue = Nothing
        dtProductionPlanningOrderLine.Columns.Add(col2Code)
        'Column ProductionPlanningOrderId
        Dim col3Code As New DataColumn()
        col3Code.ColumnName = "ProductionPlanningOrderId"
        col3Code.DataType = Type.GetType("System.Int32")
        col3Code.AllowDBNull = True
        col3Code.DefaultValue = Nothing
        dtProductionPlanningOrderLine.Columns.Add(col3Code)
        'Column Units
        Dim col4Code As New DataColumn()
        col4Code.ColumnName = "Units"
        col4Code.DataType = Type.GetType("System.Int32")
        col4Code.AllowDBNull = True
        col4Code.DefaultValue = Nothing
        dtProductionPlanningOrderLine.Columns.Add(col4Code)
        'Column Boxes
        Dim col5Code As New DataColumn()
        col5Code.ColumnName = "Boxes"
        col5Code.DataType = Type.GetType("System.Int32")
        col5Code.AllowDBNull = True
        col5Code.DefaultValue = Nothing
        dtProductionPlanningOrderLine.Columns.Add(col5Code)
        'CreatedBy
        Dim col6Code As New DataColumn()
        col6Code.ColumnName = "CreatedBy"
        col6Code.DataType = Type.GetType("System.String")
        col6Code.AllowDBNull = True
        col6Code.DefaultValue = Nothing
        dtProductionPlanningOrderLine.Columns.Add(col6Code)
        'Index
        Dim col7Code As New DataColumn()
        col7Code.ColumnName = "Index"
        col7Code.DataType = Type.GetType("System.Int32")
        col7Code.AllowDBNull = True
        col7Code.DefaultValue = Nothing
        dtProductionPlanningOrderLine.Columns.Add(col7Code)
        'Status
        Dim col8Code As New DataColumn()
        col8Code.ColumnName = "Status"
        col8Code.DataType = Type.GetType("System.Int32")
        col8Code.AllowDBNull = True
        col8Code.DefaultValue = Nothing
        dtProductionPlanningOrderLine.Columns.Add(col8Code)
        'Date Planned
        Dim col9Code As New DataColumn()
        col9Code.ColumnName = "DatePlanned"
        col9Code.DataType = Type.GetType("System.String")
        col9Code.AllowDBNull = True
        col9Code.DefaultValue = Nothing
        dtProductionPlanningOrderLine.Columns.Add(col9Code)
        'ScenarioId
        Dim col11Code As New DataColumn()
        col11Code.ColumnName = "ScenarioId"
        col11Code.DataType = Type.GetType("System.Int32")
        col11Code.AllowDBNull = True
        col11Code.DefaultValue = Nothing
        dtProductionPlanningOrderLine.Columns.Add(col11Code)
        'FieldChanged
        Dim col10Code As New DataColumn()
        col10Code.ColumnName = "FieldChanged"
        col10Code.DataType = Type.GetType("System.Int32")
        col10Code.AllowDBNull = True
        col10Code.DefaultValue = Nothing
        dtProductionPlanningOrderLine.Columns.Add(col10Code)
        GetDataTableStructure = dtProductionPlanningOrderLine
    End Function
    ''' <summary>
    ''' Sends planning lines to the SaveProductionPlanningOrderLines stored procedure with the
    ''' status type and current scenario. Returns True only when the procedure actually ran.
    ''' Database errors are rethrown after the connection closes.
    ''' </summary>
    Public Function SaveProductionPlanningOrderLines(dtProductionPlanningOrderLines As DataTable, StatusType As String, ScenarioId As String) As Boolean

        Dim _dtProductionPlanningOrderLines As DataTable
        Dim dbm As New DBManagerSettings(connectionString)
        Dim dr2 As DataRow = dbm.GetGeneralSettings()
        Dim CompanyTypeId As Integer

        CompanyTypeId = CType(dr2("CompanyTypeId"), Integer)

        ' For company type Poscosecha the incoming table is replaced by the filtered copy. Lines
        ' locked by central status never reach the procedure. The name is set again because it
        ' becomes the element name of each row in the XML sent to the procedure.
        If CompanyTypeId = CompanyType.Poscosecha Then


            _dtProductionPlanningOrderLines = ValidateProductionPlanningOrderLinesCentralStatus(dtProductionPlanningOrderLines)
            dtProductionPlanningOrderLines = New DataTable("ProductionPlanningOrderLines")
            dtProductionPlanningOrderLines = _dtProductionPlanningOrderLines
            dtProductionPlanningOrderLines.TableName = "ProductionPlanningOrderLines"


        End If



        Dim Conn As New SqlConnection(connectionString)
        Dim cmd As New SqlCommand
        Dim Status As Boolean = False

        Conn.Open()
        cmd.Connection = Conn
        Try

            ' An empty table, including one emptied by the Poscosecha filter, skips the procedure
            ' call and returns False.
            If dtProductionPlanningOrderLines.Rows.Count > 0 Then

                ' Mapping every column as an attribute makes WriteXml emit each row as one element
                ' with its values as attributes. When no filtering took place, this alters the
                ' caller's own table.
                For Each col As DataColumn In dtProductionPlanningOrderLines.Columns
                    col.ColumnMapping = MappingType.Attribute
                Next

                Dim sb As New System.Text.StringBuilder("")
                Dim sw As New System.IO.StringWriter(sb)
                ' The inline schema is written along with the data. The XML text is built every
                ' time but is only sent on servers that take it as @dataset.
                dtProductionPlanningOrderLines.WriteXml(sw, XmlWriteMode.WriteSchema)


                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "SaveProductionPlanningOrderLines"


                ' Every build of server version 09 gets the XML text as @dataset. Every other
                ' server gets the DataTable itself as a table-valued parameter.
                If cmd.Connection.ServerVersion.StartsWith("09.") Then
                    cmd.Parameters.AddWithValue("@dataset", sb.ToString)
                Else
                    cmd.Parameters.AddWithValue("@ProductionPlanningOrderLines", dtProductionPlanningOrderLines)
                End If

                cmd.Parameters.AddWithValue("@StatusType", StatusType.ToString())

                cmd.Parameters.AddWithValue("@CurrentScenarioId", ScenarioId.ToString())

                cmd.ExecuteNonQuery()

                Status = True

            End If

        Catch ex As Exception
            Status = False
            Throw ex
        Finally
            Conn.Close()
            cmd.Dispose()
        End Try


        Return Status


    End Function

    ''' <summary>
    ''' Runs the Planning_AutomaticPendingProductionOrderLine procedure for one order line on behalf
    ''' of the given user. The integer LineId is formatted into the EXEC text while the user name
    ''' goes in as a parameter. Errors are rethrown, and the connection and command are disposed in
    ''' Finally.
    ''' </summary>
    Public Function SaveProductionPlanningOrderLinesAutomatic(LineId As Integer, UserName As String) As Object
        Dim status As Boolean = False

        Dim module1 As New DBManagerSettings(connectionString)
        Dim cmd As New SqlCommand()


        Dim Conn As New SqlConnection(ConnString)
        Dim query As String

        Conn.Open()
        cmd.Connection = Conn
        Try
            query = String.Format(" EXEC [dbo].[Planning_AutomaticPendingProductionOrderLine] {0}, @UserName", LineId)
            cmd.CommandText = query
            cmd.Parameters.AddWithValue("@UserName", UserName.ToString())
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()

        End Try


    End Function

    ''' <summary>
    ''' Deletes one planning line of an order line inside a single transaction. The steps are:
    ''' central-status checks for Poscosecha companies, a soft delete of manufacture rows with a log
    ''' entry, deletion of flower rows and the line, and, for "Real" status, a change record plus
    ''' rebalancing of the remaining pending lines. Any failure rolls everything back and rethrows.
    ''' </summary>
    Public Function DeleteProductionPlanningOrderLine(ProductionPlanningOrderLineId As Integer, LineId As Integer, StatusType As String, UserName As String) As Boolean
        Dim Conn As New SqlConnection(ConnString)
        Dim transaction As SqlTransaction
        Dim cmd As New SqlCommand
        Dim Status As Boolean = False
        Dim query As String

        Dim CompanyTypeId As Integer


        Conn.Open()
        transaction = Conn.BeginTransaction()
        cmd.Connection = Conn
        cmd.CommandType = CommandType.Text
        cmd.Transaction = transaction

        Try
            query = " SELECT COUNT(*) FROM tblProductionPlanningOrderLines WHERE OrderLineId = " & LineId.ToString()
            cmd.CommandText = query
            ' An order line's only planning line is never deleted. The early Return leaves through
            ' Finally, which disposes the uncommitted transaction, and so nothing is written. A
            ' count of 0 carries on.
            Dim cantPOLs As Integer = CType(cmd.ExecuteScalar, Integer)
            'If only 1 ProductionPlanningOrderLine, then we don't do nothing about it
            If cantPOLs = 1 Then
                Return False
            End If


            ' Validity defaults to True. When the checks below set it to False nothing is deleted,
            ' yet the transaction still commits and the method returns True.
            Dim isValid As Boolean = True
            query = " SELECT companyTypeId FROM [settings.general]"
            cmd.CommandText = query
            CompanyTypeId = CType(cmd.ExecuteScalar, Integer)

            If CompanyTypeId = CompanyType.Poscosecha Then
                Dim GlobalId As Guid?
                Dim RequestStatus As Integer?
                Dim ConfirmationDate As DateTime?

                query = " SELECT GlobalId FROM tblProductionPlanningOrderLines WHERE ProductionPlanningOrderLineId = " & ProductionPlanningOrderLineId.ToString
                cmd.CommandText = query
                ' The same DBNull-to-Nothing handling as in the validation method. Without a
                ' GlobalId no status check applies and the line may be deleted.
                Try
                    GlobalId = CType(cmd.ExecuteScalar, Guid?)
                Catch ex As Exception
                    GlobalId = Nothing
                End Try
                If GlobalId IsNot Nothing Then
                    query = " SELECT RequestStatus FROM tblOrderLineStatuses WHERE GlobalId = " + FormatSQLString(GlobalId.ToString())
                    cmd.CommandText = query
                    RequestStatus = CType(cmd.ExecuteScalar, Integer?)
                    If RequestStatus IsNot Nothing Then
                        ' Request status 4, 5 or 6 blocks deletion. Any other status goes on to
                        ' the shipment check.
                        If RequestStatus.ToString = "4" Or RequestStatus.ToString = "5" Or RequestStatus.ToString = "6" Then
                            isValid = False
                        Else
                            'DO validate at shipment Log
                            Dim cantShipments As Integer = 0
                            ' The shipment log is only queried when the line's
                            ' ShipmentStatusPlanning is nonzero. One or more child shipment
                            ' statuses with ShipmentStatus 1 under this GlobalId block deletion.
                            query = " SELECT ShipmentStatusPlanning FROM tblProductionPlanningOrderLines WHERE ProductionPlanningOrderLineId = " + FormatSQLString(ProductionPlanningOrderLineId.ToString())
                            cmd.CommandText = query
                            Dim ShipmentStatusPlanning As Integer = CType(cmd.ExecuteScalar(), Integer)

                            If ShipmentStatusPlanning <> 0 Then
                                query = " SELECT ISNULL(COUNT(*),0) FROM tblOrderLineShipmentStatuses WHERE ShipmentStatus = 1  AND ParentGlobalId = " + FormatSQLString(GlobalId.ToString())
                                cmd.CommandText = query
                                cantShipments = CType(cmd.ExecuteScalar, Integer)
                            End If

                            If cantShipments > 0 Then
                                isValid = False
                            End If

                        End If
                    Else
                        'Validate if there are shipments definitives
                        Dim cantShipmentStatus As Integer = 0
                        ' With no request status row, the same shipment check decides on its own.
                        query = " SELECT ShipmentStatusPlanning FROM tblProductionPlanningOrderLines WHERE ProductionPlanningOrderLineId = " + FormatSQLString(ProductionPlanningOrderLineId.ToString())
                        cmd.CommandText = query
                        Dim ShipmentStatusPlanning As Integer = CType(cmd.ExecuteScalar(), Integer)

                        If ShipmentStatusPlanning <> 0 Then
                            query = " SELECT ISNULL(COUNT(*),0) FROM tblOrderLineShipmentStatuses WHERE ShipmentStatus = 1 AND ParentGlobalId = " + FormatSQLString(GlobalId.ToString())
                            cmd.CommandText = query
                            cantShipmentStatus = CType(cmd.ExecuteScalar, Integer)
                        End If

                        If cantShipmentStatus > 0 Then
                            isValid = False
                        End If

                    End If
                Else
                    isValid = True
                End If
            End If
            If isValid Then
                'CREATE MANUFACTURE REASON
                Dim boxesProductionPlanningOrderLine As Integer = 0
                Dim ProductionPlanningOrderLineManufactureReasonId As Integer
                ' Looks up the reason Id whose code is 'EP' to stamp on the manufacture log entry
                ' written below.
                query = " SELECT ProductionPlanningOrderLineManufactureReasonId FROM tblProductionPlanningOrderLinesManufactureReasons WHERE Code = 'EP'"
                cmd.CommandText = query
                ProductionPlanningOrderLineManufactureReasonId = CType(cmd.ExecuteScalar, Integer)

                Dim existsManufactureProductionPlanning As Integer
                ' No manufacture row gives Nothing from ExecuteScalar, which CType turns into 0.
                ' Any existing row yields its Id, which is never 0, or -1 through ISNULL. That
                ' makes the check against 0 a test for existence.
                query = " SELECT TOP 1 ISNULL(ProductionPlanningOrderLineManufactureId,-1)  FROM tblProductionPlanningOrderLinesManufacture WHERE ProductionPlanningOrderLineId =  " + ProductionPlanningOrderLineId.ToString
                cmd.CommandText = query
                existsManufactureProductionPlanning = CType(cmd.ExecuteScalar, Integer)


                ' Boxes are read before the line is deleted because the manufacture log and the
                ' change record both need the old value.
                query = " Select Boxes FROM tblProductionPlanningOrderLines WHERE ProductionPlanningOrderLineId = " + ProductionPlanningOrderLineId.ToString
                cmd.CommandText = query
                boxesProductionPlanningOrderLine = CType(cmd.ExecuteScalar, Integer)


                If existsManufactureProductionPlanning <> 0 Then

                    ' Manufacture rows are kept and marked with a Deleted timestamp from
                    ' dbo.GetDateApplyingOffsetTimeZone, not removed.
                    query = " UPDATE tblProductionPlanningOrderLinesManufacture "
                    query = query & " SET Deleted =  dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) "
                    query = query & " WHERE tblProductionPlanningOrderLinesManufacture.ProductionPlanningOrderLineId = " & ProductionPlanningOrderLineId.ToString
                    cmd.CommandText = query
                    cmd.ExecuteNonQuery()

                    ' The log row records OldValue as the line's boxes and NewValue as 0.
                    ' ProposedDate and PartitionPlanning are copied by subquery while the planning
                    ' line still exists.
                    query = " INSERT INTO tblProductionPlanningOrderLinesManufactureLog("
                    query = query & "  Logdate, UserName, GlobalId, ProductionPlanningOrderLineManufactureReasonId, OldValue, NewValue, OrderLineId, ProposedDate, PartitionPlanning)"
                    query = query & "  SELECT GETDATE(), "
                    query = query & "@UserName,"
                    query = query & " NEWID(),"
                    query = query & ProductionPlanningOrderLineManufactureReasonId.ToString & ","
                    query = query & boxesProductionPlanningOrderLine.ToString & ","
                    query = query & "0,"
                    query = query & LineId.ToString & ", "
                    query = query & "(SELECT TOP 1 ProposedDate FROM tblProductionPlanningOrderLinesManufacture WHERE ProductionPlanningOrderLineId = " & ProductionPlanningOrderLineId.ToString & "),"
                    query = query & "(SELECT TOP 1 PartitionPlanning FROM tblProductionPlanningOrderLines WHERE ProductionPlanningOrderLineId = " & ProductionPlanningOrderLineId.ToString & ")"
                    cmd.CommandText = query
                    cmd.Parameters.AddWithValue("@UserName", UserName.ToString)
                    cmd.ExecuteNonQuery()
                    ' Clearing removes @UserName so the later plain-text commands, and the
                    ' change-record call that reuses this command, do not carry a stale parameter.
                    cmd.Parameters.Clear()
                End If

                'DELETE PRODUCTIONPLANNINGFLOWERS
                query = " DELETE FROM tblProductionPlanningOrderLinesFlowers WHERE ProductionPlanningOrderLineId = " + ProductionPlanningOrderLineId.ToString
                ' Flower rows keyed by the planning line are removed first, so the line row goes
                ' last.
                cmd.CommandText = query
                cmd.ExecuteNonQuery()

                'DELETE PRODUCTIONPLANNINGLINE
                query = "DELETE FROM  tblProductionPlanningOrderLines WHERE ProductionPlanningOrderLineId = " + ProductionPlanningOrderLineId.ToString
                cmd.CommandText = query
                cmd.ExecuteNonQuery()

                ' Only the "Real" status type records the change and rebalances boxes. The
                ' change-record call receives this command, which carries the open transaction, so
                ' it commits or rolls back together with the delete.
                If StatusType = "Real" Then
                    SaveProductionPlanningOrderLineChanges(ProductionPlanningOrderLineId, LineId, UserName, "Delete", "", boxesProductionPlanningOrderLine.ToString, cmd)
                    'UPDATE BOXES TO ORDERLINES
                    Dim TotalBoxes As Integer
                    ' Order line boxes net of rejected boxes are the total to spread over the
                    ' remaining planning lines.
                    query = " Select (Boxes - BoxesRejected) As TotalBoxes FROM tblOrderLines WHERE LineId = " + LineId.ToString()
                    cmd.CommandText = query
                    TotalBoxes = CType(cmd.ExecuteScalar, Integer)

                    Dim TotalBoxesAccepted As Integer
                    Dim NewboxesOrderLines As Integer

                    Dim cantAccepted As Integer

                    query = " Select COUNT(*) FROM tblProductionPlanningOrderLines WHERE OrderLineId = " + LineId.ToString() + " And Status = 2"
                    cmd.CommandText = query
                    cantAccepted = CType(cmd.ExecuteScalar, Integer)

                    ' SUM over no rows yields NULL, which cannot be cast to Integer. The count
                    ' guard avoids that and uses 0 instead.
                    If cantAccepted > 0 Then

                        query = " Select SUM(Boxes) As BoxesAccepted FROM tblProductionPlanningOrderLines WHERE OrderLineId = " + LineId.ToString() + " And Status = 2"
                        cmd.CommandText = query
                        TotalBoxesAccepted = CType(cmd.ExecuteScalar, Integer)
                    Else
                        TotalBoxesAccepted = 0
                    End If

                    NewboxesOrderLines = TotalBoxes - TotalBoxesAccepted
                    ' Every pending line (Status 0) of the order line gets the full remainder.
                    ' Example: Boxes 100, BoxesRejected 10, accepted (Status 2) lines summing 30,
                    ' so each pending line is set to 60.
                    query = " UPDATE tblProductionPlanningOrderLines Set Boxes = " + NewboxesOrderLines.ToString() + " WHERE OrderLineId = " + LineId.ToString() + " And Status = 0"
                    cmd.CommandText = query
                    cmd.ExecuteNonQuery()

                End If

            End If

            ' Commit happens only after every step succeeded. It runs both when the delete went
            ' through and when validation blocked it.
            transaction.Commit()
            Status = True
        Catch ex As Exception
            ' Rollback undoes the manufacture soft delete, the log entry, both deletes and the
            ' rebalancing together.
            transaction.Rollback()

            Status = False
            Throw ex
        Finally
            Conn.Close()
            transaction.Dispose()
            cmd.Dispose()
            Conn.Dispose()
        End Try

        Return Status

    End Function

    ''' <summary>
    ''' Sets the flower type, grade, color and variety of each listed planning flower row in one
    ''' transaction. Either every row is updated or, on any error, none is. An empty list commits
    ''' nothing and returns True.
    ''' </summary>
    Public Function SubstituteOrderLineProductionPlanningFlowers(OrderLineProductionPlanningFlowerIds As List(Of Integer),
                                                                    FlowerTypeId As Integer, FlowerGradeId As Integer, FlowerColorId As Integer, FlowerVarietyId As Integer) As Boolean
        Dim Conn As New SqlConnection(ConnString)
        Dim transaction As SqlTransaction
        Dim cmd As New SqlCommand
        Dim Status As Boolean = False
        Dim query As String

        Try
            Conn.Open()
            transaction = Conn.BeginTransaction()
            cmd.Connection = Conn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = transaction

            ' One UPDATE is issued per Id. An Id with no matching row simply updates nothing and
            ' raises no error.
            For Each Id As Integer In OrderLineProductionPlanningFlowerIds
                query = " UPDATE tblProductionPlanningOrderLinesFlowers Set FlowerTypeId = " + FlowerTypeId.ToString() + ", FlowerColorId = " + FlowerColorId.ToString() + ","
                ' A grade of -1 stores NULL. Type, color and variety are always written as given.
                If Not FlowerGradeId = -1 Then
                    query = query + " FlowerGradeId = " + FlowerGradeId.ToString() + ","
                Else
                    query = query + " FlowerGradeId = NULL,"
                End If
                query = query + " FlowerVarietyId = " + FlowerVarietyId.ToString()
                query = query + " WHERE OrderLineProductionPlanningFlowerId = " + Id.ToString()

                cmd.CommandText = query

                cmd.ExecuteNonQuery()
            Next

            transaction.Commit()
            Status = True

        Catch ex As Exception
            ' The transaction may still be Nothing if opening the connection or starting the
            ' transaction failed. Hence the checks before Rollback and Dispose.
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If
            Status = False
            Throw ex
        Finally
            Conn.Close()
            If transaction IsNot Nothing Then
                transaction.Dispose()
            End If
            cmd.Dispose()
            Conn.Dispose()
        End Try

        Return Status


    End Function

#End Region

End Class

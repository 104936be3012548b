' Reads and writes flower purchase-order shipment data and farm orders in SQL Server by building
' SQL text and running it through ADO.NET commands. Farm orders are saved in one transaction:
' SaveFarmOder inserts each header and reads back its identity. It stamps that id on the header's
' lines and passes its own command to SaveFarmOrderLines, which calls SaveFarmOrderLine once per
' line; it then writes the box total back to the header. The read methods query by standing order
' or by shipment, and the shipment-box queries add an ORDER BY only when the sort text passes a
' pattern check.
Imports GalviNor.Core
Imports GalviNor.Core.DataAccess
Imports JalriNo.BusinessEntities

Imports JalriNo.Enums
Imports JalriNo.Common.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient

Imports JalriNo.Integration.Core.GoogleCloud

Imports System.Linq

Imports JalriNo.Tools
Imports GalviNorAzure.Infra.ServiceBus
Imports GalviNor.Core.Win.DataAccess
Imports GalviNorAzure.CrossCutting

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon


#Region "Margin Calculation"


#End Region

#Region "Saving Method"

    ''' <summary>
    ''' Adds the flower and product columns of each row into the ByRef totals. The totals are only
    ''' added to, never reset, so the caller must start them at zero or they build up across calls.
    ''' Each cell goes through Integer.Parse, Decimal.Parse or Double.Parse, so a DBNull or
    ''' non-numeric value throws. Example: a row with FlowerBoxes 3 and ProductBoxes 2 adds 5 to
    ''' TotalBoxes and 1 to TotalLines.
    ''' </summary>
    Sub CalculateFlowerOrderShipmentTotals(dt As DataTable, ByRef TotalBoxes As Integer, ByRef TotalFullBoxes As Decimal _
                                           , ByRef TotalPOAmount As Decimal, ByRef TotalStems As Integer, ByRef TotalBunches As Integer _
                                           , ByRef TotalLines As Integer)
        Dim Boxes As Integer
        Dim Fs As Decimal
        Dim FullBoxes As Double

        Dim Frm As String

        Dim POAmount As Decimal
        Dim Stems As Integer
        Dim Bunches As Integer

        For Each Row As DataRow In dt.Rows
            Boxes = Integer.Parse(Row("FlowerBoxes")) + Integer.Parse(Row("ProductBoxes"))

            ' Full boxes can be fractional and are summed as Double before being added to the
            ' Decimal total; for example, 0.5 plus 0.25 adds 0.75 to TotalFullBoxes.
            FullBoxes = Double.Parse(Row("FlowerFullBoxes")) + Double.Parse(Row("ProductFullBoxes"))

            Fs = Integer.Parse(Row("FlowerBoxesReceived")) + Integer.Parse(Row("ProductBoxesReceived"))

            POAmount = Decimal.Parse(Row("ProductAmount")) + Decimal.Parse(Row("FlowerAmount"))

            Stems = Integer.Parse(Row("ProductStems")) + Integer.Parse(Row("FlowerStems"))
            Bunches = Integer.Parse(Row("ProductBunches")) + Integer.Parse(Row("FlowerBunches"))

            TotalBoxes += Boxes
            TotalFullBoxes += FullBoxes
            TotalPOAmount += POAmount
            TotalStems += Stems
            TotalBunches += Bunches

            TotalLines += 1
        Next

    End Sub
    ''' <summary>
    ''' Runs on the caller's command, so it uses whatever open connection and transaction that
    ''' command already carries. If no row or no shipment id comes back, the parse throws instead of
    ''' returning a default.
    ''' </summary>
    Function GetFlowerOrderShipmentId(FlowerPurchaseOrderId As Integer, ByRef Command As SqlCommand) As Integer
        Dim ReturnValue As Integer


        Try

            Dim strSQL As String = " SELECT FlowerOrderShipmentId FROM qryFlowerOrders WHERE FlowerOrderId = " + FlowerPurchaseOrderId.ToString
            ' Overwrites the command's type and text, so the caller's previous CommandText is gone
            ' after this call.
            Command.CommandType = CommandType.Text
            Command.CommandText = strSQL
            ReturnValue = Integer.Parse(Command.ExecuteScalar)

        Catch Ex As Exception
            Throw Ex
        Finally

        End Try

        Return ReturnValue

    End Function

#End Region

#Region "Deprecated Methods"

#Region "Farm Order"

    ''' <summary>
    ''' Saves every order in a single transaction. Any failure rolls back all headers and lines
    ''' inserted so far, sets the list to Nothing and rethrows. On success, the same list comes back
    ''' with FarmOrderId set on each order and SubLineId set on each line.
    ''' </summary>
    Public Function SaveFarmOder(FarmOrders As List(Of FarmOrder)) As List(Of FarmOrder)
        Dim Conn As New SqlConnection(ConnString)

        Dim Comm As New SqlCommand
        Dim Tran As SqlTransaction

        Dim PMgr As New DBManagerProducts(ConnString)
        Dim FMgr As New DBManagerFlowers(ConnString)
        Dim GMgr As New DBManagerJalreRia(ConnString)
        Dim SMgr As New DBManagerSettings(ConnString)
        Dim Sql As String = ""

        ' Read before the connection opens. When the setting is true, headers get NULL
        ' DateApproved and ApprovedBy; when false, they are stamped approved now by the order's
        ' CreatedBy.
        Dim GenerateFarmLine As Boolean = CBool(SMgr.GetSalesSettings.Item("GenerateFarmLineOnSaleLineApproval"))

        Try
            Conn.Open()
            ' Tran is only assigned once Open succeeds, so if Open throws it stays Nothing; that
            ' is why Catch and Finally test it before use.
            Tran = Conn.BeginTransaction
            Comm.Connection = Conn
            Comm.CommandType = CommandType.Text
            Comm.Transaction = Tran

            Dim BoxesInPO As Integer
            Dim VendorId As Integer
            Dim Reference As String
            Dim SequenceNumber As Integer
            Dim FarmOrderId As Integer
            Dim DueDate As Date
            Dim CreatedBy As String
            Dim CreatedFromId As Integer
            Dim Comments As String
            Dim SalesProgram As String

            For Each FarmOrder As FarmOrder In FarmOrders

                Dim sbInsertHeaderString As StringBuilder = New StringBuilder
                ' OrderId and DateExported are inserted as NULL. BoxesInPO starts at 0 because the
                ' real total is only known after the lines are walked; the UPDATE below fills it
                ' in.
                sbInsertHeaderString.Append("INSERT INTO tblFarmOrders (OrderId, VendorId, Reference, SequenceNumber")
                sbInsertHeaderString.Append(", DateCreated, DueDate, SalesProgram, DateExported, BoxesInPO, CreatedFromId, DateApproved, ApprovedBy")
                sbInsertHeaderString.Append(") VALUES (")
                sbInsertHeaderString.Append("NULL,")
                sbInsertHeaderString.Append(FarmOrder.VendorId.ToString).Append(",")
                sbInsertHeaderString.Append(DBManagerCommon.FormatSQLString(FarmOrder.Reference)).Append(",")
                sbInsertHeaderString.Append(FarmOrder.SequenceNumber.ToString).Append(",")
                sbInsertHeaderString.Append("GETDATE(),")
                sbInsertHeaderString.Append(DBManagerCommon.FormatSQLString(FarmOrder.DueDate)).Append(",")
                sbInsertHeaderString.Append(DBManagerCommon.FormatSQLString(FarmOrder.SalesProgram)).Append(",")
                sbInsertHeaderString.Append("NULL,")
                sbInsertHeaderString.Append("0,")
                sbInsertHeaderString.Append(FarmOrder.CreatedFromId.ToString).Append(",")
                If Not GenerateFarmLine Then
                    sbInsertHeaderString.Append("GETDATE(),")
                    sbInsertHeaderString.Append(DBManagerCommon.FormatSQLString(FarmOrder.CreatedBy)).Append(")")
                Else
                    sbInsertHeaderString.Append("NULL,")
                    sbInsertHeaderString.Append("NULL)")
                End If

                Sql = sbInsertHeaderString.ToString
                Comm.CommandText = Sql
                Comm.ExecuteNonQuery()

                ' Save the record primary key (Id)
                Sql = " SELECT @@IDENTITY "
                ' Reads back the identity made by the insert on this same connection and
                ' transaction; the lines need it before they can point at their header.
                Comm.CommandText = Sql
                FarmOrder.FarmOrderId = Integer.Parse(Comm.ExecuteScalar)

                BoxesInPO = 0
                ' Gives each line the new header id and sums its boxes; for example, lines of 4
                ' and 6 boxes give BoxesInPO 10.
                For Each FarmOrderLine As FarmOrderLine In FarmOrder.Lines
                    FarmOrderLine.FarmOrderId = FarmOrder.FarmOrderId
                    BoxesInPO += FarmOrderLine.Boxes
                Next

                ' Passing Comm makes the lines join this transaction, so SaveFarmOrderLines
                ' neither commits nor closes anything here.
                FarmOrder.Lines = SaveFarmOrderLines(FarmOrder.Lines, Comm)

                Sql = " UPDATE tblFarmOrders SET "
                Sql += " BoxesInPO = " + BoxesInPO.ToString
                Sql += " WHERE FarmOrderId = " + FarmOrder.FarmOrderId.ToString

                Comm.CommandText = Sql
                Comm.ExecuteNonQuery()
            Next

            Tran.Commit()
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            FarmOrders = Nothing
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Comm.Dispose()
            If Tran IsNot Nothing Then Tran.Dispose()
        End Try

        Return FarmOrders

    End Function
    ''' <summary>
    ''' With a ContextCommand, it works on that command and leaves commit, rollback and disposal to
    ''' its owner. Without one, it opens its own connection and transaction and commits only after
    ''' every line is saved. It returns the same list object.
    ''' </summary>
    Public Function SaveFarmOrderLines(FarmOrderLines As List(Of FarmOrderLine), Optional ContextCommand As SqlCommand = Nothing) As List(Of FarmOrderLine)
        Dim PMgr As New DBManagerProducts(ConnString)
        Dim FMgr As New DBManagerFlowers(ConnString)

        Dim _Conn As SqlConnection
        Dim _Command As SqlCommand
        Dim _Transaction As SqlTransaction

        Dim Sql As String
        If ContextCommand IsNot Nothing Then
            _Command = ContextCommand
        Else
            _Conn = New SqlConnection(ConnString)
            _Command = New SqlCommand
            _Conn.Open()
            _Transaction = _Conn.BeginTransaction
            _Command.Connection = _Conn
            _Command.CommandType = CommandType.Text
            _Command.Transaction = _Transaction
        End If


        Try
            For Each FarmOrderLine As FarmOrderLine In FarmOrderLines
                ' SaveFarmOrderLine sets SubLineId, and may replace Recipe, on the same line
                ' object, so the returned list carries those values.
                FarmOrderLine = SaveFarmOrderLine(FarmOrderLine, _Command)
            Next

            If ContextCommand Is Nothing Then _Transaction.Commit()
        Catch ex As Exception
            If ContextCommand Is Nothing Then _Transaction.Rollback()
            Throw ex
        Finally
            If ContextCommand Is Nothing Then
                _Conn.Close()
                _Transaction.Dispose()
                _Command.Dispose()
                _Conn.Dispose()
            End If

        End Try

        Return FarmOrderLines

    End Function

    ''' <summary>
    ''' Needs a command that is already open with its transaction. The recipe insert and the box
    ''' code check run on that command, so they see uncommitted rows from the same transaction. The
    ''' recipe is inserted first so that its new Id can fill the ProductId column.
    ''' </summary>
    Public Function SaveFarmOrderLine(FarmOrderLine As FarmOrderLine, ByRef Command As SqlCommand) As FarmOrderLine

        Dim Sql As String
        Dim PMgr As New DBManagerProducts(ConnString)
        Dim IsDefined As Boolean = False

        If FarmOrderLine.RecipeDifferent Then
            FarmOrderLine.Recipe = PMgr.InsertNewRecipe(FarmOrderLine.Recipe, Command)
        End If

        ' The box code is trimmed before lookup. An unknown code throws, and in both callers that
        ' throw leads to a rollback.
        IsDefined = PMgr.IsBoxCodeDefined(FarmOrderLine.BoxCode.Trim, Command)

        If Not IsDefined Then
            Throw New Exception("Error: Box Code " + FarmOrderLine.BoxCode.Trim + " is not defined")
        End If

        'Save the record
        Sql = "INSERT INTO tblFarmLines (LineId, BoxCode, Boxes, Pack, Cost, ComponentId, VendorId"
        Sql += ", ProductCode, SleeveCode, DateCreated, CreatedBy, DateAssigned, AssignedBy"
        Sql += ", DatePreBooked, PreBookedBy, Comments, RecipeDifferent, DateExported, SequenceNumber"
        Sql += ", BoxesInPO, LabelType, FoodType, SleeveCode2, Exported, ProductId"
        Sql += ", CustomerId, CustomerGroupId, RequestDate, FarmOrderId, FarmLineNumber"
        Sql += ") VALUES ("
        ' A LineId of -1 means the line has no linked line id, so NULL is stored.
        If FarmOrderLine.LineId <> -1 Then
            Sql += FarmOrderLine.LineId.ToString + ","
        Else
            Sql += "NULL,"
        End If

        Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.BoxCode) + ","
        Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.Boxes) + ","
        Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.Pack) + ","
        Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.Cost) + ","
        Sql += "NULL,"  'Component


        ' A VendorId of 0 is stored as NULL rather than as vendor 0.
        If FarmOrderLine.VendorId <> 0 Then
            Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.VendorId) + ","
        Else
            Sql += "NULL,"
        End If
        Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.ProductCode) + ","  'Product
        Sql += "NULL,"  'Sleeve
        Sql += "GETDATE()," 'DateCreate
        Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.CreatedBy) + ","
        Sql += "NULL," 'DateAssigned
        Sql += "NULL,"    'AssignedBy 
        Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.DatePreBooked) + ","
        Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.PreBookedBy) + ","
        Sql += "NULL,"
        ' In VB, True converts to -1, so Math.Abs turns it into 1; False stays 0. The column
        ' therefore gets 1 or 0.
        Sql += Math.Abs(CType(FarmOrderLine.RecipeDifferent, Integer)).ToString + ","
        Sql += "NULL,"
        Sql += "NULL,"
        Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.BoxesInPO) + ","
        Sql += "NULL,"
        Sql += "NULL,"
        Sql += "NULL,"
        Sql += "0,"
        ' The ProductId column receives the recipe's Id, or NULL when the line has no recipe.
        If Not FarmOrderLine.Recipe Is Nothing Then
            Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.Recipe.Id) + ","
        Else
            Sql += "NULL,"
        End If
        Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.CustomerId) + ","
        Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.CustomerGroupId) + ","
        Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.RequestDate) + ","
        ' FarmOrderId is nullable; both Nothing and -1 are stored as NULL, so a line can be saved
        ' without a header.
        If FarmOrderLine.FarmOrderId Is Nothing Then
            Sql += "NULL,"
        Else
            If FarmOrderLine.FarmOrderId <> -1 Then
                Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.FarmOrderId) + ","
            Else
                Sql += "NULL,"
            End If
        End If
        Sql += DBManagerCommon.FormatSQLString(FarmOrderLine.FarmLineNumber) + ")"
        Command.CommandText = Sql
        Command.ExecuteNonQuery()

        ' Now get the Id assigned to this record
        Sql = "SELECT  @@IDENTITY "
        Command.CommandText = Sql
        ' SubLineId receives the identity of the new tblFarmLines row, read on the same
        ' connection.
        FarmOrderLine.SubLineId = Command.ExecuteScalar

        Return FarmOrderLine

    End Function

#End Region

#End Region


    ''' <summary>
    ''' Any error while reading makes this return Nothing instead of throwing, so callers must tell
    ''' Nothing apart from an empty list. FlowerOrderId is aliased as PurchaseOrderId for
    ''' LoadThinPurchaseOrder.
    ''' </summary>
    Public Function GetThinPurchaseOrdersByStandingOrderId(StandingOrderId As Integer) As List(Of ThinPurchaseOrder)
        Dim Conn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim Sql As String
        Dim ReturnValue As New List(Of ThinPurchaseOrder)

        Sql = "SELECT FlowerOrderId AS PurchaseOrderId, * FROM tblFlowerOrders WHERE FlowerPurchaseStandingOrderId = " + StandingOrderId.ToString
        Conn.Open()
        Command.Connection = Conn
        Command.CommandType = CommandType.Text
        Command.CommandText = Sql
        Try
            Reader = Command.ExecuteReader
            While Reader.Read
                ReturnValue.Add(LoadThinPurchaseOrder(Reader))
            End While
        Catch ex As Exception
            ReturnValue = Nothing
        Finally
            ' Reader is Nothing if ExecuteReader failed, so it is checked before closing.
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Looks for a POType 1 order of the same standing order whose DueDate falls on the same
    ''' calendar day, from 00:00 to 23:59. If one exists, it returns True and sets poid to the POId
    ''' from ExecuteScalar.
    ''' </summary>
    Function IsDefinedPurchaseOrderForCurrentDateOfWeek(ProductPurchaseOrder As ProductPurchaseOrder _
                                                        , ByRef poid As Integer) As Boolean
        Dim Conn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Sql As String
        Dim Pid As Integer = -1
        Dim ReturnValue As Boolean = False
        Dim CId As Object = Nothing

        Conn.Open()
        Command.Connection = Conn
        Try

            Dim dt As DateTime = ProductPurchaseOrder.DueDate
            Dim IncludeSaturday As Integer = -1

            Dim FirstDayOfWeek As DateTime
            Dim LastDayOfWeek As Date

            DBManagerCommon.GetFirstAndLastDayOfWeek(dt, FirstDayOfWeek, LastDayOfWeek, IncludeSaturday)

            ' Dates are written as yyyyMMdd with the invariant culture, so the literal does not
            ' depend on the machine's regional settings.
            Sql = " SELECT POId " _
                  + " FROM tblFlowerOrders WHERE FlowerPurchaseStandingOrderId = " + ProductPurchaseOrder.FlowerPurchaseStandingOrderId.ToString _
                  + " AND (DueDate >='" + ProductPurchaseOrder.DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00' AND DueDate <= '" + ProductPurchaseOrder.DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 23:59')  AND POType = 1"

            Command.CommandType = CommandType.Text
            Command.CommandText = Sql
            CId = Command.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        ' ExecuteScalar gives Nothing when no row matches; in that case poid is left unchanged and
        ' False is returned.
        If CId = Nothing Then
            Return False
        Else
            poid = Integer.Parse(CId.ToString)
            Return True
        End If


    End Function


    ''' <summary>
    ''' Counts POType 0 orders of the same standing order whose DueDate lies between the first and
    ''' last day returned by GetFirstAndLastDayOfWeek for the order's due date. It returns True when
    ''' the count is at least one.
    ''' </summary>
    Function IsDefinedFlowerOrderForCurrentDateOfWeek(FlowerPurchaseOrder As FlowerPurchaseOrder) As Boolean
        Dim Conn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Sql As String
        Dim Count As Integer
        Dim ReturnValue As Boolean = False

        Conn.Open()
        Command.Connection = Conn
        Try

            Dim dt As DateTime = FlowerPurchaseOrder.DueDate
            Dim IncludeSaturday As Integer = -1

            Dim FirstDayOfWeek As DateTime
            Dim LastDayOfWeek As Date

            DBManagerCommon.GetFirstAndLastDayOfWeek(dt, FirstDayOfWeek, LastDayOfWeek, IncludeSaturday)

            Sql = " SELECT COUNT(*) FROM tblFlowerOrders WHERE FlowerPurchaseStandingOrderId = " + FlowerPurchaseOrder.FlowerPurchaseStandingOrderId.ToString _
                     + " AND (DueDate >=" + DBManagerCommon.FormatSQLString(FirstDayOfWeek) + " AND DueDate <= " + DBManagerCommon.FormatSQLString(LastDayOfWeek) + ")  AND POType = 0"

            Command.CommandType = CommandType.Text
            Command.CommandText = Sql
            Count = Integer.Parse(Command.ExecuteScalar())
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
        If Count > 0 Then
            ReturnValue = True
        Else
            ReturnValue = False
        End If

        Return ReturnValue
    End Function


    ''' <summary>
    ''' Matches one sort item: a bracketed or plain identifier, optionally prefixed by one qualifier
    ''' and a dot, optionally followed by ASC or DESC. For example, t.VendorCode DESC and [Box Code]
    ''' both match.
    ''' </summary>
    Private Const ShipmentSortColumnPattern As String = "(\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*)(\.(\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*))?(\s+(ASC|DESC))?"

    ''' <summary>
    ''' The whole of SortBy must be a comma-separated list of those items, anchored at both ends,
    ''' and Nothing is rejected. SortMode must be blank or a single ASC or DESC. If either check
    ''' fails, callers add no ORDER BY at all.
    ''' </summary>
    Private Shared Function IsSafeShipmentSortClause(SortBy As String, SortMode As String) As Boolean
        If SortBy Is Nothing OrElse Not Regex.IsMatch(SortBy, "^\s*" + ShipmentSortColumnPattern + "(\s*,\s*" + ShipmentSortColumnPattern + ")*\s*$", RegexOptions.IgnoreCase) Then Return False
        Return String.IsNullOrWhiteSpace(SortMode) OrElse Regex.IsMatch(SortMode, "^\s*(ASC|DESC)\s*$", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Returns every column of the per-box shipment view for one shipment, passing 3600 to
    ''' GetDataTable, unlike the ByPO variants, which use its default.
    ''' </summary>
    Public Function GetFlowerOrderShipmentLinesBoxes(FlowerOrderShipmentId As Integer, SortBy As String, SortMode As String) As DataTable

        Dim Sql As String = " SELECT * FROM qryFlowerOrderShipmentLinesBoxes WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString

        If IsSafeShipmentSortClause(SortBy, SortMode) Then
            ' For example, SortBy BoxCode with SortMode DESC appends ORDER BY BoxCode DESC. A
            ' blank SortMode leaves only a trailing space.
            Sql += " ORDER BY " + SortBy + " " + SortMode
        End If

        Return GetDataTable(Sql, 3600)

    End Function

    Public Function GetFlowerOrderShipmentLinesBoxesCSFI(FlowerOrderShipmentId As Integer, SortBy As String, SortMode As String) As DataTable

        ' CompanyCode is taken from the first tblCompanies row with no ordering and repeats on
        ' every row. The explicit column list fixes the shape of the returned table.
        Dim Sql As String = " SELECT (SELECT TOP 1 Code FROM tblCompanies) AS CompanyCode, POLineId,Identifier,AWBNumber,StartSequenceNumber,VendorCode,ProductIntegrationCode,ShipmentDate,BoxCode, Boxes, BillingPack,ProductName,InvoiceId,OrderDuedate,POLineReference,EndSequenceNumber,FlowerOrderShipmentId,CostPerUnit,POId,Slot, VendorId, LocationCode, CustomerAccountNumber, POReference, AAO, AWB FROM qryFlowerOrderShipmentLinesBoxes WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString

        If IsSafeShipmentSortClause(SortBy, SortMode) Then
            Sql += " ORDER BY " + SortBy + " " + SortMode
        End If

        Return GetDataTable(Sql, 3600)

    End Function


    ''' <summary>
    ''' Adds a PurchaseOrderId filter to the per-box view. No return type is declared, so callers
    ''' receive the DataTable typed as Object.
    ''' </summary>
    Public Function GetFlowerOrderShipmentLinesBoxesByPO(FlowerOrderShipmentId As Integer, PurchaseOrderId As Integer, SortBy As String, SortMode As String)

        Dim Sql As String = " SELECT * FROM qryFlowerOrderShipmentLinesBoxes WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString + " AND PurchaseOrderId = " + PurchaseOrderId.ToString

        If IsSafeShipmentSortClause(SortBy, SortMode) Then
            Sql += " ORDER BY " + SortBy + " " + SortMode
        End If

        Return GetDataTable(Sql)

    End Function
    Public Function GetFlowerOrderShipmentLinesByPO(FlowerOrderShipmentId As Integer, PurchaseOrderId As Integer, SortBy As String, SortMode As String)

        ' Same shipment and purchase order filter, but against the line-level view
        ' qryFlowerOrderShipmentLines instead of the per-box view.
        Dim Sql As String = " SELECT * FROM qryFlowerOrderShipmentLines WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString + " AND PurchaseOrderId = " + PurchaseOrderId.ToString
        If IsSafeShipmentSortClause(SortBy, SortMode) Then
            Sql += " ORDER BY " + SortBy + " " + SortMode
        End If

        Return GetDataTable(Sql)

    End Function

End Class

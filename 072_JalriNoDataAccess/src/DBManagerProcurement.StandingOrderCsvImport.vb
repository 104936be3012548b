Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Products.DataAccess
Imports JalriNo.Tools
Imports System.Data.OleDb
Imports GalviNor.Core
Imports Newtonsoft.Json
Imports JalriNo.Integration.Core
Imports JalriNo.Common.BusinessEntities
Imports Microsoft.ServiceBus.Messaging
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.DataAccess

Partial Public Class DBManagerProcurement
    Inherits Common.DataAccess.DBManagerCommon


    ''' <summary>
    ''' Counts the purchase-order inventory items on a line through the caller's command, so it runs
    ''' on that command's connection and transaction and overwrites its CommandText. Any count above
    ''' zero returns True.
    ''' </summary>
    Public Function HavePurchaseOrderInventoryItems(ByVal POLineId As Integer, ByVal POTypeId As Integer, ByVal FlowerOrderShipmentLineId As Integer, ByVal Command As SqlCommand) As Boolean
        Dim Count As Integer = 0
        Dim Flag As Boolean = False

        ' A FlowerOrderShipmentLineId of -1 drops the shipment-line filter, so items on any
        ' shipment line of that POLineId and POTypeId are counted.
        If FlowerOrderShipmentLineId <> -1 Then
            Command.CommandText = " SELECT COUNT(*) FROM tblPurchaseOrderInventoryItems WHERE POLineId = " & POLineId.ToString()
            Command.CommandText += " AND FlowerOrderShipmentLineId = " & FlowerOrderShipmentLineId.ToString() + " AND POTypeId = " & POTypeId.ToString
        Else
            Command.CommandText = " SELECT COUNT(*) FROM tblPurchaseOrderInventoryItems WHERE POLineId = " & POLineId.ToString()
            Command.CommandText += " AND POTypeId = " & POTypeId.ToString
        End If
        Try
            Count = Command.ExecuteScalar()
        Catch ex As Exception
            ' Query errors are rethrown unchanged, so the caller can roll back its own
            ' transaction.
            Throw
        End Try

        If Count = 0 Then
            Flag = False
        Else
            Flag = True
        End If

        Return Flag
    End Function
    ''' <summary>
    ''' Returns the line comments of one farm order sub-line. Any error returns an empty string,
    ''' including the case where no row matches, since ExecuteScalar then yields Nothing and
    ''' ToString throws.
    ''' </summary>
    Public Function GetFarmOrderLineComments(ByVal SubLineId As Integer) As String
        Dim Conn As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim Sql As String

        Try
            Conn.Open()
            Command.Connection = Conn
            Command.CommandType = CommandType.Text
            Command.CommandText = Sql
            ' ISNULL turns a NULL comment into an empty string, so a matching row with no comment
            ' also returns "".
            Sql = " SELECT ISNULL(LineComments,'') FROM qryFarmOrderLines"
            Sql += " WHERE SubLineId  = " & SubLineId.ToString()
            Command.CommandText = Sql

            Return Command.ExecuteScalar.ToString
        Catch ex As Exception
            Return ""
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one cost per comma-separated SubLineId, in the same order as the input, all read on
    ''' one connection.
    ''' </summary>
    Public Function GetFarmOrderLinesCost(ByVal SubLineIds As String) As List(Of Decimal)
        Dim Conn As New SqlConnection(Me.ConnString)
        Dim Cost As Decimal
        Dim Command As New SqlCommand
        Dim Sql As String
        Dim IdsList As List(Of String)
        Dim DTData As DataTable
        Dim Counter As Integer = 0


        GetFarmOrderLinesCost = New List(Of Decimal)
        ' An empty input string still splits into one empty id, and Long.Parse throws on it, as it
        ' does on any non-numeric id.
        IdsList = SubLineIds.Split(",").ToList

        Try
            Conn.Open()
            Command.Connection = Conn
            Command.CommandType = CommandType.Text

            For Each Id In IdsList
                DTData = New DataTable
                Sql = " SELECT tblFarmLines.Cost, tblOrderLines.IsCombo, tblOrderLines.Price, tblOrderLines.StemsPerBunch, tblOrderLines.CostUnit "
                Sql += "  FROM tblFarmLines INNER JOIN "
                Sql += "  tblOrderLines ON tblFarmLines.LineId = tblOrderLines.LineId"

                Sql += "  WHERE tblFarmLines.SubLineId = " & Long.Parse(Id).ToString
                ' Only the first row is used. If a SubLineId has no matching farm line, Rows(0)
                ' throws and the exception propagates to the caller.
                DTData = Me.GetDataTable(Sql, Command)
                ' A combo line priced per bunch (IsCombo = 1 and CostUnit = 1) costs Price divided
                ' by StemsPerBunch. For example, Price 12 with 10 stems per bunch gives 1.2. A
                ' StemsPerBunch of 0 throws a DivideByZeroException. Every other line uses
                ' tblFarmLines.Cost as stored.
                If DTData.Rows(0)("IsCombo") = 1 And DTData.Rows(0)("CostUnit") = 1 Then
                    Dim StemsPerBunch As Decimal = DTData.Rows(0)("StemsPerBunch")
                    Dim Price As Decimal = DTData.Rows(0)("Price")
                    GetFarmOrderLinesCost.Add(Price / StemsPerBunch)
                Else
                    Cost = DTData.Rows(0)("Cost")
                    GetFarmOrderLinesCost.Add(Cost)
                End If
            Next

        Catch ex As Exception
            Throw
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the standing order, its lines, each line's days and the order's weekdays in one
    ''' transaction, then returns the order as reloaded from the database. On any error it rolls
    ''' back and returns Nothing without rethrowing.
    ''' </summary>
    Public Function InsertProductPurchaseStandingOrderFromCSVFile(ByVal ProductPurchaseStandingOrder As ProductPurchaseStandingOrder) As ProductPurchaseStandingOrder

        Dim DBSettings As New DBManagerSettings(Me.ConnString)
        Dim Row As DataRow
        Dim IsCreated As Boolean = False
        Dim Conn As New SqlClient.SqlConnection(Me.ConnString)
        Dim Tran As SqlClient.SqlTransaction
        Dim Command As New SqlClient.SqlCommand
        Dim ProductPurchaseStandingOrderInserted As ProductPurchaseStandingOrder = New ProductPurchaseStandingOrder
        Dim Sql As String

        ' All work is done on a deep clone, so the line Ids assigned below are set on the clone
        ' and never on the caller's object.
        ProductPurchaseStandingOrderInserted = ProductPurchaseStandingOrder.DeepClone()

        Dim ProductPurchaseStandingOrderId As Integer = ProductPurchaseStandingOrderInserted.Id
        ProductPurchaseStandingOrderInserted.Id = ProductPurchaseStandingOrderId

        Row = DBSettings.GetProcurementSettings()
        Try

            ' The existence check runs on its own connection before the transaction opens. If the
            ' Id already exists, nothing is inserted and the unreloaded clone is returned.
            IsCreated = IsCreatedPurchaseStandingOrder(ProductPurchaseStandingOrderId)

            If IsCreated = False Then

                Conn.Open()
                Tran = Conn.BeginTransaction
                Command.Connection = Conn
                Command.CommandType = CommandType.Text
                Command.Transaction = Tran
                Sql = "INSERT INTO tblFlowerPurchaseStandingOrders (FlowerPurchaseStandingOrderId, VendorId"
                Sql = Sql & ", Reference, POType, StartDate, EndDate, IsActive, Comments, DateCreated, " _
                & " CreatedBy" _
                & ") VALUES ("
                Sql = Sql & ProductPurchaseStandingOrderInserted.Id.ToString & ","

                Sql += FormatSQLString(ProductPurchaseStandingOrderInserted.VendorId) + ","
                Sql += FormatSQLString(ProductPurchaseStandingOrderInserted.Reference) + ","
                Sql += FormatSQLString(ProductPurchaseStandingOrderInserted.POType) + ","
                ' Dates are written as invariant yyyyMMdd strings at midnight, so the local
                ' culture does not change how SQL Server reads them.
                Sql += FormatSQLString(ProductPurchaseStandingOrderInserted.StartDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00") + ","
                ' An EndDate on the same calendar day as GetDateNullValue is stored as NULL. Any
                ' other end date is stored.
                If ProductPurchaseStandingOrderInserted.EndDate.ToString("MM/dd/yyyy") <> GetDateNullValue.ToString("MM/dd/yyyy") Then
                    Sql += FormatSQLString(ProductPurchaseStandingOrderInserted.EndDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00") + ","
                Else
                    Sql += "NULL" & ","
                End If
                ' New orders are always inserted with IsActive = 1.
                Sql += "1,"
                Sql += FormatSQLString(ProductPurchaseStandingOrderInserted.Comments) + ","
                Sql += "GETDATE()" & ","
                Sql += FormatSQLString(ProductPurchaseStandingOrderInserted.CreatedBy)
                Sql += ")"

                Command.CommandText = Sql
                Command.ExecuteNonQuery()

                For Each Line In ProductPurchaseStandingOrderInserted.Lines
                    Sql = "INSERT INTO tblProductPurchaseStandingOrderLines "
                    Sql += "(FlowerPurchaseStandingOrderId, ProductId, RecipeId, IsCombo, "
                    Sql += " BoxCode, Pack, CostUnit, CostPerUnit, Stems, Boxes, SaleStandingOrderId, CustomerId, UPCNumber, SlotNumber, RetailPrice, PullDate, Reference) VALUES ("
                    Sql += ProductPurchaseStandingOrderInserted.Id.ToString
                    ' Line.Product.ProductType.Id fills the ProductId column, and Line.Product.Id
                    ' fills the RecipeId column.
                    Sql += "," + FormatSQLString(Line.Product.ProductType.Id)
                    Sql += "," + FormatSQLString(Line.Product.Id)
                    Sql += "," + FormatSQLString(Line.Product.IsCombo)
                    Sql += "," + FormatSQLString(Line.BoxCode)
                    Sql += "," + FormatSQLString(Line.Pack)
                    Sql += "," + FormatSQLString(Line.CostUnit)
                    Sql += "," + FormatSQLString(Line.CostPerUnit)
                    Sql += "," + FormatSQLString(Line.Stems)
                    ' Boxes starts at 0 and is replaced after the day rows are inserted.
                    Sql += ",0"
                    ' A value of -1 for SaleStandingOrderId or CustomerId is written as NULL.
                    If Line.SaleStandingOrderId <> -1 Then
                        Sql += "," + FormatSQLString(Line.SaleStandingOrderId)
                    Else
                        Sql += ",NULL"
                    End If
                    If Line.CustomerId <> -1 Then
                        Sql += "," + FormatSQLString(Line.CustomerId)
                    Else
                        Sql += ",NULL"
                    End If

                    Sql += "," + FormatSQLString(Line.UPC)
                    Sql += "," + FormatSQLString(Line.Slot)
                    Sql += "," + FormatSQLString(Line.RetailPrice)
                    Sql += "," + FormatSQLString(Line.PullDate)
                    Sql += "," + FormatSQLString(Line.Reference)
                    Sql += ")"
                    Command.CommandText = Sql
                    Command.ExecuteNonQuery()

                    ' @@IDENTITY is read on the same transaction command right after the line
                    ' insert, so it gives the new line's id that the day rows reference.
                    Command.CommandText = "SELECT  @@IDENTITY"
                    Line.Id = Command.ExecuteScalar
                    For Each Day As PurchaseStandingOrderLineDay In Line.Days
                        Sql = "INSERT INTO tblProductPurchaseStandingOrderLinesAndDays (PurchaseStandingOrderLineId, [DayOfWeek], Boxes) VALUES(" & Line.Id.ToString & "," _
                & Day.DayOfWeek.ToString & "," _
                & Day.Boxes.ToString & ")"
                        Command.CommandText = Sql
                        Command.ExecuteNonQuery()
                    Next


                    ' The line's Boxes becomes the sum of its day rows. For example, days with 2,
                    ' 3 and 0 boxes give 5. A line with no days gets NULL, because SUM over no
                    ' rows is NULL.
                    Sql = "UPDATE tblProductPurchaseStandingOrderLines SET Boxes = " _
                    & " (SELECT SUM(Boxes) FROM tblProductPurchaseStandingOrderLinesAndDays WHERE PurchaseStandingOrderLineId = " & Line.Id.ToString & ")" _
                    & " WHERE PurchaseStandingOrderLineId = " & Line.Id.ToString
                    Command.CommandText = Sql
                    Command.ExecuteNonQuery()

                Next

                ' The order's weekdays are saved through the same command, so they commit or roll
                ' back with the header and lines.
                Me.SaveFlowerPurchaseStandingOrdersAndWeekDays(ProductPurchaseStandingOrderInserted.Id, CType(ProductPurchaseStandingOrderInserted, StandingOrder).Days, Command)

                Tran.Commit()


                ' Reloading after the commit returns the stored values, including database-set
                ' fields such as DateCreated.
                ProductPurchaseStandingOrderInserted = Me.GetProductPurchaseStandingOrder(ProductPurchaseStandingOrderInserted.Id)
            End If


        Catch ex As Exception
            ProductPurchaseStandingOrderInserted = Nothing
            ' Tran is only set when the order did not already exist. The Nothing checks here and
            ' in Finally cover the path where it was never opened.
            If Tran IsNot Nothing Then Tran.Rollback()
        Finally
            Conn.Close()
            If Tran IsNot Nothing Then Tran.Dispose()
            Command.Dispose()
            Conn.Dispose()
        End Try

        Return ProductPurchaseStandingOrderInserted

    End Function

    ''' <summary>
    ''' Returns True when at least one standing order has the given Id.
    ''' </summary>
    Public Function IsCreatedPurchaseStandingOrder(ByVal PurchaseStandingOrderId As Integer) As Boolean
        Dim Conn As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim Sql As String
        Dim Found As Integer
        Dim Flag As Boolean = False

        ' The connection is opened outside the Try, so a failure to connect propagates to the
        ' caller, while a failing query only yields False.
        Conn.Open()
        Command.Connection = Conn

        Try

            Sql = " SELECT COUNT(*) FROM tblFlowerPurchaseStandingOrders WHERE FlowerPurchaseStandingOrderId = " & PurchaseStandingOrderId.ToString
            Command.CommandType = CommandType.Text
            Command.CommandText = Sql
            Found = Integer.Parse(Command.ExecuteScalar)

        Catch ex As Exception
            Found = 0
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        If Found > 0 Then
            Flag = True
        End If
        Return Flag
    End Function

End Class

Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Common.BusinessEntities.BusinessEntity
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Data access for inventory work: picking orders, their lines and picked-box records, receiving
''' purchase-order boxes into tblFlowersInventory and tblHardgoodsInventory, box moves, stem returns
''' and order-receipt stamps. Methods that receive a SqlCommand run on the caller's connection and
''' transaction and neither commit nor roll back, so the caller decides the outcome. The others open
''' their own connection from ConnString, and most of those that write wrap their statements in a
''' transaction they commit or roll back themselves. SQL helpers such as GetScalar, GetDataTable,
''' GetNextID, FormatSQLString and Cast come from DBManagerCommon.
''' </summary>
Public Class DBManagerInventories
    Inherits DBManagerCommon

    ''' <summary>
    ''' Shared by every instance in the process. ReceiveFlowerInventory holds it for its whole run,
    ''' so two of its calls in one process cannot both read the FlowersInventoryBoxId counter in
    ''' [Settings.Inventory] and write it back at the same time.
    ''' LoadBoxesInFlowersInventoryByFlowerPurchaseOrder and LoadBoxesImportedInFlowersInventory
    ''' also advance that counter but do not take this lock.
    ''' </summary>
    Shared messagesLock = New Object

#Region "Classes"


    ''' <summary>
    ''' Only hands the connection string to the base class; each method builds its own SqlConnection
    ''' from Me.ConnString when it needs one.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

#Region " InventoryPickingOrders "

    ''' <summary>
    ''' Filter consumed by GetThinInventoryPickingOrders. DateColumnName is inserted as a column
    ''' name into the WHERE clause. DateFrom and DateTo contribute only their calendar day. A
    ''' ProductionTask of Undefined turns the task filter off.
    ''' </summary>
    <Serializable>
    Public Class SearchInventoryPickingOrdersParam
        Inherits DBManagerCommon.SearchParam
        Public ProductionTask As JalriNo.Enums.ProductionTask
        ''' <summary>
        ''' Must name a date column of tblInventoryPickingOrders, such as PickingDate,
        ''' ProductionDate or CreationDate, because the text becomes part of the SQL as is.
        ''' </summary>
        Public DateColumnName As String
        Public DateFrom As DateTime
        Public DateTo As DateTime
    End Class

    ''' <summary>
    ''' Implicit numbering gives Flowers = 0, Products = 1 and Harvest = 2, while All is pinned to
    ''' -1, outside that range.
    ''' </summary>
    Public Enum OrderTypes
        Flowers
        Products
        Harvest
        All = -1
    End Enum
#End Region

#End Region

    ''' <summary>
    ''' Sums tblOrderLines.Pack over the recipe's final-product inventory rows that are not in
    ''' status -2 and have no CustomerId, grouped by customer group. Because the join is per
    ''' inventory row, a line's Pack is counted once for each matching row: a line with Pack 12 and
    ''' three unassigned rows contributes 36. Only the first group row the reader returns is used,
    ''' so groups summing to 10 and 5 give one of those values, not 15. No rows give 0.
    ''' </summary>
    Public Function GetFinishedBunchesAvailability(ByVal RecipeId As Integer) As Integer

        Dim objConn As New SqlConnection(Me.ConnString)
        Dim objComm As New SqlCommand
        Dim objReader As IDataReader
        Dim strSQLString As String
        Dim Bunches As Integer

        strSQLString = "SELECT "
        strSQLString &= " qryGroupsAndCustomers.CustomerGroup, qryGroupsAndCustomers.GroupId, "
        ' The WHERE clause fixes RecipeId to one value, so the result has one row per distinct
        ' customer group. Orders whose customer has no group fall into one extra row with a NULL
        ' group, from the LEFT OUTER JOIN.
        strSQLString &= " tblOrderLines.RecipeId, Bunches = SUM(tblOrderLines.Pack) "
        strSQLString &= " FROM "
        strSQLString &= " tblOrders INNER JOIN "
        strSQLString &= " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId INNER JOIN "
        strSQLString &= " tblFinalProductInventory ON tblOrderLines.LineId = tblFinalProductInventory.LineId LEFT OUTER JOIN "
        strSQLString &= " qryGroupsAndCustomers ON tblOrders.CustomerId = qryGroupsAndCustomers.CustomerId "
        strSQLString &= " WHERE "
        strSQLString &= " tblFinalProductInventory.Status <> -2 AND tblFinalProductInventory.CustomerId IS NULL "
        ' RecipeId is an Integer, so its ToString is only an optional sign and digits.
        strSQLString &= " AND tblOrderLines.RecipeId = " & RecipeId.ToString
        strSQLString &= " GROUP BY "
        strSQLString &= " qryGroupsAndCustomers.CustomerGroup, qryGroupsAndCustomers.GroupId, tblOrderLines.RecipeId "

        objConn.Open()
        objComm.Connection = objConn
        objComm.CommandText = strSQLString

        Try
            objReader = objComm.ExecuteReader
            ' Read is called once. Any further group rows stay unread and are discarded when the
            ' reader closes.
            If objReader.Read Then
                Bunches = objReader("Bunches")
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not objReader.IsClosed Then objReader.Close()
            objConn.Close()
            objConn.Dispose()
            objComm.Dispose()
        End Try

        Return Bunches

    End Function

    ''' <summary>
    ''' Returns the BoxId of every tblFinalProductInventory row tied to the work order, in ascending
    ''' order. A work order with no rows yields an empty list, never Nothing.
    ''' </summary>
    Function GetWorkOrderBoxes(ByVal WorkOrderId As Integer) As List(Of Integer)
        Dim objConn As New SqlConnection(Me.ConnString)
        Dim objComm As New SqlCommand
        Dim objReader As IDataReader = Nothing
        Dim aResult As New List(Of Integer)

        objConn.Open()
        objComm.Connection = objConn
        objComm.CommandText = " SELECT BoxId FROM tblFinalProductInventory WHERE WorkOrderId = " & WorkOrderId.ToString & " ORDER BY BoxId "

        Try
            objReader = objComm.ExecuteReader
            While objReader.Read
                ' The value goes through Integer.Parse, so a BoxId outside the Int32 range raises
                ' an exception, which propagates after the Finally block has released the reader,
                ' command and connection.
                aResult.Add(Integer.Parse(objReader("BoxId")))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is still Nothing when ExecuteReader itself failed, so it is closed only
            ' when it was actually created and is still open.
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            objConn.Close()
            objConn.Dispose()
            objComm.Dispose()
        End Try

        Return aResult

    End Function

#Region " ThinInventoryPickingOrder "

    ''' <summary>
    ''' Maps the current row of a tblInventoryPickingOrders reader onto a ThinInventoryPickingOrder.
    ''' The ModificationDate column feeds DateModified, and ProductionTaskId feeds ProductionTask.
    ''' The caller must already have advanced the reader with Read.
    ''' </summary>
    Protected Function LoadThinInventoryPickingOrder(ByVal DataReader As IDataReader) As ThinInventoryPickingOrder
        Dim oInventoryPickingOrder As New ThinInventoryPickingOrder
        oInventoryPickingOrder.Id = Cast(DataReader("InventoryPickingOrderId"), TypeCode.Int32, False)
        oInventoryPickingOrder.Name = Cast(DataReader("Name"), TypeCode.String, False)
        oInventoryPickingOrder.ProductionTask = Cast(DataReader("ProductionTaskId"), TypeCode.Int32, False)
        oInventoryPickingOrder.CreatedBy = Cast(DataReader("CreatedBy"), TypeCode.String, False)
        oInventoryPickingOrder.CreationDate = Cast(DataReader("CreationDate"), TypeCode.DateTime, False)
        oInventoryPickingOrder.ModifiedBy = Cast(DataReader("ModifiedBy"), TypeCode.String, False)
        oInventoryPickingOrder.DateModified = Cast(DataReader("ModificationDate"), TypeCode.DateTime, False)
        oInventoryPickingOrder.PickingDate = Cast(DataReader("PickingDate"), TypeCode.DateTime, False)
        oInventoryPickingOrder.ProductionDate = Cast(DataReader("ProductionDate"), TypeCode.DateTime, False)
        oInventoryPickingOrder.AssignedTo = Cast(DataReader("AssignedTo"), TypeCode.String, False)
        oInventoryPickingOrder.Status = Cast(DataReader("Status"), TypeCode.Int32, False)
        oInventoryPickingOrder.Comments = Cast(DataReader("Comments"), TypeCode.String, False)
        oInventoryPickingOrder.Boxes = Cast(DataReader("Boxes"), TypeCode.Int32, False)
        oInventoryPickingOrder.FullBoxes = Cast(DataReader("FullBoxes"), TypeCode.Single, False)
        ' EqBoxes is not a column of the table. It is computed by a separate query for each order,
        ' so loading a list of N orders issues N extra queries while the list reader is still
        ' open.
        oInventoryPickingOrder.EqBoxes = GetInventoryPickingOrderEqBoxes(oInventoryPickingOrder.Id)

        Return oInventoryPickingOrder
    End Function

    ''' <summary>
    ''' Fetches one picking order by id and returns Nothing when the id does not exist.
    ''' </summary>
    Public Function GetThinInventoryPickingOrder(ByVal InventoryPickingOrderId As Integer) As ThinInventoryPickingOrder
        Dim objConn As New SqlConnection(Me.ConnString)
        Dim objComm As New SqlCommand
        Dim objReader As SqlDataReader
        Dim oResult As ThinInventoryPickingOrder = Nothing

        objConn.Open()
        objComm.Connection = objConn
        objComm.CommandText = "SELECT * FROM tblInventoryPickingOrders WHERE InventoryPickingOrderId = " & InventoryPickingOrderId.ToString

        Try
            objReader = objComm.ExecuteReader
            If objReader.Read Then
                oResult = LoadThinInventoryPickingOrder(objReader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            objConn.Close()
            objConn.Dispose()
            objComm.Dispose()
        End Try

        Return oResult
    End Function

    ''' <summary>
    ''' Lists the picking orders whose chosen date column falls within the requested days,
    ''' optionally filtered by production task, sorted as the caller asks. No match gives an empty
    ''' list.
    ''' </summary>
    Public Function GetThinInventoryPickingOrders(ByVal SearchParam As SearchInventoryPickingOrdersParam) As List(Of ThinInventoryPickingOrder)
        Dim objConn As New SqlConnection(Me.ConnString)
        Dim objComm As New SqlClient.SqlCommand
        Dim objReader As SqlDataReader
        Dim oResult As New List(Of ThinInventoryPickingOrder)

        objConn.Open()
        objComm.Connection = objConn
        ' Each bound is rendered as yyyyMMdd with the invariant culture, so the time parts of
        ' DateFrom and DateTo are ignored. The window runs from 00:00 on DateFrom's day to 23:59
        ' on DateTo's day, whatever hours the caller set.
        objComm.CommandText = " SELECT * FROM tblInventoryPickingOrders " &
                              " WHERE (" & SearchParam.DateColumnName & " BETWEEN '" & SearchParam.DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' " &
                              " AND '" & SearchParam.DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59') "
        ' Undefined disables the task filter. Otherwise the enum is converted to its numeric value
        ' and compared with ProductionTaskId.
        If SearchParam.ProductionTask <> JalriNo.Enums.ProductionTask.Undefined Then
            objComm.CommandText &= " AND ProductionTaskId = " & Integer.Parse(SearchParam.ProductionTask).ToString
        End If
        ' SortBy and SortMode from the base SearchParam are appended as they are. SortBy must be a
        ' column of the table and SortMode a direction such as ASC or DESC, or the query fails.
        objComm.CommandText &= " ORDER BY " & SearchParam.SortBy & " " & SearchParam.SortMode

        Try
            objReader = objComm.ExecuteReader
            While objReader.Read
                oResult.Add(LoadThinInventoryPickingOrder(objReader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            objConn.Close()
            objConn.Dispose()
            objComm.Dispose()
        End Try

        Return oResult
    End Function

#End Region

#Region " ThinInventoryPickingOrderLine "

    ''' <summary>
    ''' Maps a tblInventoryPickingOrderLines row, with the DateCreated column becoming CreationDate.
    ''' The caller must already have called Read.
    ''' </summary>
    Protected Function LoadThinInventoryPickingOrderLine(ByVal DataReader As IDataReader) As ThinInventoryPickingOrderLine
        Dim oInventoryPickingOrderLine As New ThinInventoryPickingOrderLine
        oInventoryPickingOrderLine.Id = Cast(DataReader("InventoryPickingOrderLineId"), TypeCode.Int32, False)
        oInventoryPickingOrderLine.InventoryPickingOrderId = Cast(DataReader("InventoryPickingOrderId"), TypeCode.Int32, False)
        oInventoryPickingOrderLine.OrderLineId = Cast(DataReader("OrderLineId"), TypeCode.Int32, False)
        oInventoryPickingOrderLine.CreationDate = Cast(DataReader("DateCreated"), TypeCode.DateTime, False)
        Return oInventoryPickingOrderLine
    End Function

    ''' <summary>
    ''' Returns the picking order line with that id, or Nothing when none exists.
    ''' </summary>
    Public Function GetThinInventoryPickingOrderLine(ByVal InventoryPickingOrderLineId As Integer) As ThinInventoryPickingOrderLine
        Dim objConn As New SqlConnection(Me.ConnString)
        Dim objComm As New SqlCommand
        Dim objReader As SqlDataReader
        Dim oResult As ThinInventoryPickingOrderLine = Nothing

        objConn.Open()
        objComm.Connection = objConn
        objComm.CommandText = "SELECT * FROM tblInventoryPickingOrderLines WHERE InventoryPickingOrderLineId = " & InventoryPickingOrderLineId

        Try
            objReader = objComm.ExecuteReader
            If objReader.Read Then
                oResult = LoadThinInventoryPickingOrderLine(objReader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            objConn.Close()
            objConn.Dispose()
            objComm.Dispose()
        End Try

        Return oResult
    End Function

    ''' <summary>
    ''' Returns every line of a picking order, ordered by line id ascending. An order with no lines
    ''' gives an empty list.
    ''' </summary>
    Public Function GetThinInventoryPickingOrderLines(ByVal InventoryPickingOrderId As Integer) As List(Of ThinInventoryPickingOrderLine)
        Dim objConn As New SqlConnection(Me.ConnString)
        Dim objComm As New SqlClient.SqlCommand
        Dim objReader As SqlDataReader
        Dim oResult As New List(Of ThinInventoryPickingOrderLine)

        objConn.Open()
        objComm.Connection = objConn
        objComm.CommandText = " SELECT * FROM tblInventoryPickingOrderLines " &
                              " WHERE InventoryPickingOrderId = " & InventoryPickingOrderId.ToString &
                              " ORDER BY InventoryPickingOrderLineId ASC "
        Try
            objReader = objComm.ExecuteReader
            While objReader.Read
                oResult.Add(LoadThinInventoryPickingOrderLine(objReader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            objConn.Close()
            objConn.Dispose()
            objComm.Dispose()
        End Try

        Return oResult
    End Function

#End Region

#Region " ThinInventoryPickingOrderLineBoxesPicked "

    ''' <summary>
    ''' Maps a tblInventoryPickingOrderLineBoxesPicked row. FullBoxes is read as Double here, while
    ''' the order-level FullBoxes in LoadThinInventoryPickingOrder is read as Single.
    ''' </summary>
    Protected Function LoadThinInventoryPickingOrderLineBoxesPicked(ByVal DataReader As IDataReader) As ThinInventoryPickingOrderLineBoxesPicked
        Dim oInventoryPickingOrderLineBoxesPicked As New ThinInventoryPickingOrderLineBoxesPicked
        oInventoryPickingOrderLineBoxesPicked.Id = Cast(DataReader("InventoryPickingOrderLineBoxesPickedId"), TypeCode.Int32, False)
        oInventoryPickingOrderLineBoxesPicked.InventoryPickingOrderLineId = Cast(DataReader("InventoryPickingOrderLineId"), TypeCode.Int32, False)
        oInventoryPickingOrderLineBoxesPicked.POLineId = Cast(DataReader("POLineId"), TypeCode.Int32, False)
        oInventoryPickingOrderLineBoxesPicked.CreationDate = Cast(DataReader("DateCreated"), TypeCode.DateTime, False)
        oInventoryPickingOrderLineBoxesPicked.Boxes = Cast(DataReader("Boxes"), TypeCode.Int32, False)
        oInventoryPickingOrderLineBoxesPicked.FullBoxes = Cast(DataReader("FullBoxes"), TypeCode.Double, False)
        Return oInventoryPickingOrderLineBoxesPicked
    End Function

    ''' <summary>
    ''' Returns one boxes-picked record by its id, or Nothing if it is absent.
    ''' </summary>
    Public Function GetThinInventoryPickingOrderLineBoxPicked(ByVal InventoryPickingOrderLineBoxesPickedId As Integer) As ThinInventoryPickingOrderLineBoxesPicked
        Dim objConn As New SqlConnection(Me.ConnString)
        Dim objComm As New SqlCommand
        Dim objReader As SqlDataReader
        Dim oResult As ThinInventoryPickingOrderLineBoxesPicked = Nothing

        objConn.Open()
        objComm.Connection = objConn
        objComm.CommandText = "SELECT * FROM tblInventoryPickingOrderLineBoxesPicked WHERE InventoryPickingOrderLineBoxesPickedId = " & InventoryPickingOrderLineBoxesPickedId

        Try
            objReader = objComm.ExecuteReader
            If objReader.Read Then
                oResult = LoadThinInventoryPickingOrderLineBoxesPicked(objReader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            objConn.Close()
            objConn.Dispose()
            objComm.Dispose()
        End Try

        Return oResult
    End Function


    ''' <summary>
    ''' Returns all boxes-picked records of one picking order line. No ORDER BY is given, so the
    ''' list is in whatever order the server returns the rows.
    ''' </summary>
    Public Function GetThinInventoryPickingOrderLineBoxesPicked(ByVal InventoryPickingOrderLineId As Integer) As List(Of ThinInventoryPickingOrderLineBoxesPicked)
        Dim objConn As New SqlConnection(Me.ConnString)
        Dim objComm As New SqlClient.SqlCommand
        Dim objReader As SqlDataReader
        Dim oResult As New List(Of ThinInventoryPickingOrderLineBoxesPicked)

        objConn.Open()
        objComm.Connection = objConn
        objComm.CommandText = "SELECT * FROM tblInventoryPickingOrderLineBoxesPicked WHERE InventoryPickingOrderLineId = " & InventoryPickingOrderLineId.ToString

        Try
            objReader = objComm.ExecuteReader
            While objReader.Read
                oResult.Add(LoadThinInventoryPickingOrderLineBoxesPicked(objReader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            objConn.Close()
            objConn.Dispose()
            objComm.Dispose()
        End Try

        Return oResult
    End Function
#End Region

#Region " GetInventoryPickingOrderEqBoxes "

    ''' <summary>
    ''' Total equivalent boxes picked for a picking order, summed from
    ''' qryInventoryPickingOrderLines. IsNull turns the sum over no rows into 0 in SQL, and the
    ''' Nothing/DBNull check covers the same case on the client, so an order without lines returns
    ''' 0.
    ''' </summary>
    Public Function GetInventoryPickingOrderEqBoxes(ByVal InventoryPickingOrderId As Integer) As Single
        Dim strSQLString As String = " SELECT IsNull(SUM(EqBoxesPicked),0)  FROM qryInventoryPickingOrderLines " &
                                        " WHERE InventoryPickingOrderId = " & InventoryPickingOrderId.ToString
        Dim objScalar As Object

        objScalar = Me.GetScalar(strSQLString)
        If (objScalar Is Nothing OrElse objScalar Is DBNull.Value) Then
            Return 0
        Else
            Return Single.Parse(objScalar)
        End If

    End Function

#End Region


#Region " SaveInventoryPickingOrder "

    ''' <summary>
    ''' Inserts a new picking order or updates an existing one in its own transaction, and returns
    ''' the saved copy. The argument is deep-cloned first, so the caller's object still has Id -1
    ''' after an insert; the new id must be read from the returned object.
    ''' </summary>
    Public Function SaveInventoryPickingOrder(ByVal InventoryPickingOrder As ThinInventoryPickingOrder) As ThinInventoryPickingOrder
        Dim objConn As New SqlConnection(Me.ConnString)
        Dim objComm As New SqlClient.SqlCommand
        Dim objTrans As SqlTransaction

        InventoryPickingOrder = InventoryPickingOrder.DeepClone

        objConn.Open()
        objComm.Connection = objConn
        objTrans = objConn.BeginTransaction
        objComm.CommandType = CommandType.Text
        objComm.Transaction = objTrans

        Try
            ' Id -1 marks a new order. The id comes from GetNextID, which is called without this
            ' command, and is then written explicitly into the INSERT.
            If InventoryPickingOrder.Id = -1 Then
                InventoryPickingOrder.Id = GetNextID("tblInventoryPickingOrders", "InventoryPickingOrderId")
                ' The insert sets CreatedBy but not ModifiedBy, ModificationDate or CreationDate;
                ' those columns get whatever the table supplies.
                objComm.CommandText = " INSERT INTO tblInventoryPickingOrders (" &
                                      "  InventoryPickingOrderId, " &
                                      "  Name, " &
                                      "  ProductionTaskId, " &
                                      "  CreatedBy, " &
                                      "  PickingDate, " &
                                      "  ProductionDate, " &
                                      "  AssignedTo, " &
                                      "  Status, " &
                                      "  Comments " &
                                      " ) VALUES (" &
                                      FormatSQLString(InventoryPickingOrder.Id) & "," &
                                      FormatSQLString(InventoryPickingOrder.Name) & "," &
                                      FormatSQLString(InventoryPickingOrder.ProductionTask) & "," &
                                      FormatSQLString(InventoryPickingOrder.CreatedBy) & "," &
                                      FormatSQLString(InventoryPickingOrder.PickingDate) & "," &
                                      FormatSQLString(InventoryPickingOrder.ProductionDate) & "," &
                                      FormatSQLString(InventoryPickingOrder.AssignedTo) & "," &
                                      FormatSQLString(InventoryPickingOrder.Status) & "," &
                                      FormatSQLString(InventoryPickingOrder.Comments) &
                                      ")"
                objComm.ExecuteNonQuery()
            Else
                ' The update rewrites every editable column, including ModifiedBy and
                ' ModificationDate from the object, but never CreatedBy. An id that does not exist
                ' updates zero rows and raises no error.
                objComm.CommandText = " UPDATE tblInventoryPickingOrders SET " &
                                      " Name = " & FormatSQLString(InventoryPickingOrder.Name) & "," &
                                      "  ProductionTaskId = " & FormatSQLString(InventoryPickingOrder.ProductionTask) & "," &
                                      "  ModifiedBy = " & FormatSQLString(InventoryPickingOrder.ModifiedBy) & "," &
                                      "  ModificationDate = " & FormatSQLString(InventoryPickingOrder.DateModified) & "," &
                                      "  PickingDate = " & FormatSQLString(InventoryPickingOrder.PickingDate) & "," &
                                      "  ProductionDate = " & FormatSQLString(InventoryPickingOrder.ProductionDate) & "," &
                                      "  AssignedTo = " & FormatSQLString(InventoryPickingOrder.AssignedTo) & "," &
                                      "  Status = " & FormatSQLString(InventoryPickingOrder.Status) & "," &
                                      "  Comments = " & FormatSQLString(InventoryPickingOrder.Comments) & "" &
                                      " WHERE InventoryPickingOrderId = " & FormatSQLString(InventoryPickingOrder.Id)
                objComm.ExecuteNonQuery()
            End If
            objTrans.Commit()
        Catch ex As Exception
            ' Any failure rolls back and rethrows, so the order is never half-saved.
            objTrans.Rollback()
            Throw ex
        Finally
            objConn.Close()
            objConn.Dispose()
            objTrans.Dispose()
            objComm.Dispose()
        End Try
        Return InventoryPickingOrder
    End Function

#End Region

#Region " SaveInventoryPickingOrderLine "

    ''' <summary>
    ''' Saves a picking order line and all of its boxes-picked children in one transaction. A line
    ''' is matched by its (InventoryPickingOrderId, OrderLineId) pair, and a child by (line,
    ''' POLineId, POType). Matches are updated and everything else is inserted. The boxes of a
    ''' matched child are added to the stored count rather than replacing it. Works on a deep clone
    ''' and returns that clone with its ids filled in.
    ''' </summary>
    Public Function SaveInventoryPickingOrderLine(ByVal PickingOrderLine As InventoryPickingOrderLine) As InventoryPickingOrderLine
        Dim objComm As New SqlClient.SqlCommand
        Dim intNextID As Integer
        Dim objReader As SqlClient.SqlDataReader

        objComm.Connection = New SqlClient.SqlConnection(Me.ConnString)
        objComm.Connection.Open()
        ' The transaction is attached to the command itself, and it is later committed or rolled
        ' back through objComm.Transaction.
        objComm.Transaction = objComm.Connection.BeginTransaction
        objComm.CommandType = CommandType.Text
        PickingOrderLine = PickingOrderLine.DeepClone

        Try
            objComm.CommandText = " SELECT InventoryPickingOrderLineId FROM tblInventoryPickingOrderLines " &
                                  " WHERE InventoryPickingOrderId = " & FormatSQLString(PickingOrderLine.InventoryPickingOrderId) &
                                  " AND OrderLineId = " & FormatSQLString(PickingOrderLine.OrderLineId)

            ' If a line with the same picking order and order line already exists, its id replaces
            ' whatever id the caller sent. Saving the same pair twice therefore updates one row
            ' instead of inserting a duplicate. The same lookup query is executed up to three
            ' times here.
            If (objComm.ExecuteScalar IsNot Nothing AndAlso objComm.ExecuteScalar IsNot DBNull.Value) Then
                PickingOrderLine.Id = Integer.Parse(objComm.ExecuteScalar)
            End If


            ' A value of -1 at this point means no stored row matched and the caller sent a new
            ' line.
            If PickingOrderLine.Id = -1 Then
                PickingOrderLine.Id = GetNextID("tblInventoryPickingOrderLines", "InventoryPickingOrderLineId")
                objComm.CommandText = " INSERT INTO tblInventoryPickingOrderLines (" &
                                      "  InventoryPickingOrderLineId, " &
                                      "  InventoryPickingOrderId, " &
                                      "  OrderLineId " &
                                      " ) VALUES (" &
                                      FormatSQLString(PickingOrderLine.Id) & "," &
                                      FormatSQLString(PickingOrderLine.InventoryPickingOrderId) & "," &
                                      FormatSQLString(PickingOrderLine.OrderLineId) & " )"
                objComm.ExecuteNonQuery()
            Else
                objComm.CommandText = " UPDATE tblInventoryPickingOrderLines SET " &
                                      "  InventoryPickingOrderId = " & FormatSQLString(PickingOrderLine.InventoryPickingOrderId) & "," &
                                      "  OrderLineId = " & FormatSQLString(PickingOrderLine.OrderLineId) &
                                      " WHERE InventoryPickingOrderLineId = " & FormatSQLString(PickingOrderLine.Id)
                objComm.ExecuteNonQuery()
            End If

            ' One id is fetched before the loop and incremented locally after each insert, so the
            ' children inserted in one call get consecutive ids. Children that are updated do not
            ' consume an id.
            intNextID = GetNextID("tblInventoryPickingOrderLineBoxesPicked", "InventoryPickingOrderLineBoxesPickedId")

            For Each oLine As ThinInventoryPickingOrderLineBoxesPicked In PickingOrderLine.Lines

                ' Each child is re-pointed to the saved line, which matters when the line was just
                ' inserted with a new id.
                oLine.InventoryPickingOrderLineId = PickingOrderLine.Id
                objComm.CommandText = " SELECT InventoryPickingOrderLineBoxesPickedId, Boxes " &
                                      " FROM tblInventoryPickingOrderLineBoxesPicked " &
                                      " WHERE InventoryPickingOrderLineId = " & FormatSQLString(oLine.InventoryPickingOrderLineId) &
                                      " AND POLineId = " & FormatSQLString(oLine.POLineId) &
                                      " AND POTypeId = " & FormatSQLString(oLine.POType)

                Try
                    objReader = objComm.ExecuteReader
                    ' For an existing child, the stored box count is added to the incoming one: a
                    ' stored 4 plus an incoming 3 is saved as 7. Callers therefore pass the boxes
                    ' being added now, not a running total.
                    If objReader.Read Then
                        oLine.Id = Integer.Parse(objReader("InventoryPickingOrderLineBoxesPickedId"))
                        oLine.Boxes += Integer.Parse(objReader("Boxes"))
                    End If
                Catch ex As Exception
                    Throw ex
                Finally
                    ' The reader is closed before the command is reused, because a SqlConnection
                    ' without multiple active result sets allows only one open reader at a time.
                    If objReader IsNot Nothing Then
                        If Not objReader.IsClosed Then
                            objReader.Close()
                        End If
                    End If
                End Try


                ' Flower and product purchase lines keep their full-box equivalence in different
                ' views, so POType chooses which view is queried.
                If oLine.POType = POTypes.Flowers Then
                    objComm.CommandText = "SELECT FullEquivalent FROM qryFlowerOrderLines WHERE POLineId = " & oLine.POLineId.ToString

                ElseIf oLine.POType = POTypes.Products Then
                    objComm.CommandText = "SELECT FullEquivalent FROM qryProductOrderLines WHERE POLineId = " & oLine.POLineId.ToString
                End If

                ' FullBoxes is Boxes divided by the line's FullEquivalent, in floating point: 7
                ' boxes with a FullEquivalent of 2 give 3.5. It is recomputed from the accumulated
                ' Boxes, so it stays consistent with the new total.
                oLine.FullBoxes = oLine.Boxes / Double.Parse(objComm.ExecuteScalar)

                If oLine.Id = -1 Then
                    ' New children take the next id from the local counter.
                    oLine.Id = intNextID
                    objComm.CommandText = " INSERT INTO tblInventoryPickingOrderLineBoxesPicked (" &
                                          "  InventoryPickingOrderLineBoxesPickedId, " &
                                          "  InventoryPickingOrderLineId, " &
                                          "  POLineId, " &
                                          "  POTypeId, " &
                                          "  Boxes, " &
                                          "  FullBoxes " &
                                          " ) VALUES (" &
                                          FormatSQLString(oLine.Id) & "," &
                                          FormatSQLString(oLine.InventoryPickingOrderLineId) & "," &
                                          FormatSQLString(oLine.POLineId) & "," &
                                          FormatSQLString(oLine.POType) & "," &
                                          FormatSQLString(oLine.Boxes) & "," &
                                          FormatSQLString(oLine.FullBoxes) & " )"
                    objComm.ExecuteNonQuery()
                    intNextID = intNextID + 1
                Else
                    objComm.CommandText = " UPDATE tblInventoryPickingOrderLineBoxesPicked SET " &
                                          "  InventoryPickingOrderLineId = " & FormatSQLString(oLine.InventoryPickingOrderLineId) & "," &
                                          "  POLineId = " & FormatSQLString(oLine.POLineId) & "," &
                                          "  POTypeId = " & FormatSQLString(oLine.POType) & "," &
                                          "  Boxes = " & FormatSQLString(oLine.Boxes) & "," &
                                          "  FullBoxes = " & FormatSQLString(oLine.FullBoxes) &
                                          " WHERE InventoryPickingOrderLineBoxesPickedId = " & FormatSQLString(oLine.Id)
                    objComm.ExecuteNonQuery()
                End If

            Next

            ' The commit covers the line and every child, and a failure at any step rolls all of
            ' them back.
            objComm.Transaction.Commit()

        Catch ex As Exception
            objComm.Transaction.Rollback()
            Throw ex
        Finally
            objComm.Connection.Close()
            objComm.Connection.Dispose()
            objComm.Dispose()
        End Try
        Return PickingOrderLine
    End Function

#End Region

#Region " DeleteInventoryPickingOrderLineBoxesPicked "

    ''' <summary>
    ''' Deletes one boxes-picked record, but throws the message below instead when any
    ''' tblFlowersInventory row still references it. No transaction is used, so the check and the
    ''' delete are separate statements.
    ''' </summary>
    Public Sub DeleteInventoryPickingOrderLineBoxesPicked(ByVal InventoryPickingOrderLineBoxesPickedId As Integer)
        Dim objComm As New SqlClient.SqlCommand

        objComm.Connection = New SqlClient.SqlConnection(Me.ConnString)
        objComm.Connection.Open()
        objComm.CommandType = CommandType.Text

        Try
            ' The check goes through GetScalar rather than objComm. COUNT never returns NULL, so
            ' IsNULL only guarantees that Integer.Parse receives a number.
            Dim strSQLString As String = "SELECT IsNULL(COUNT(*),0) FROM tblFlowersInventory WHERE InventoryPickingOrderLineBoxesPickedId = " & InventoryPickingOrderLineBoxesPickedId.ToString
            Dim objScalar = Me.GetScalar(strSQLString)
            If Integer.Parse(objScalar) > 0 Then Throw New Exception("There are boxes already scanned for this picking line.")

            objComm.CommandText = " DELETE FROM tblInventoryPickingOrderLineBoxesPicked " &
                                  " WHERE InventoryPickingOrderLineBoxesPickedId = " & InventoryPickingOrderLineBoxesPickedId.ToString
            objComm.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            objComm.Connection.Close()
            objComm.Connection.Dispose()
            objComm.Dispose()
        End Try
    End Sub
#End Region

#Region "Flowers"

#Region "Flowers Inventory"

#Region "Receives"

#Region "Flower Order"

    ''' <summary>
    ''' Next free flower box id: one more than the largest BoxId in either tblFlowersInventory or
    ''' tblFlowersInventoryLeftOver, so a new box never reuses an id from either table. With maxima
    ''' of 120 and 130, the candidates are 121 and 131, and 131 is returned. Two empty tables give
    ''' 1.
    ''' </summary>
    Protected Function GetNextFlowerBoxID() As Long
        Dim strSQLString As String
        Dim lngFlowersInventory As Long = 0
        Dim lngFlowersInventoryLeftOver As Long = 0

        strSQLString = " SELECT IsNull(Max(BoxId),0)+1 FROM tblFlowersInventory "

        lngFlowersInventory = Long.Parse(GetScalar(strSQLString))

        strSQLString = " SELECT IsNull(Max(BoxId),0)+1 FROM tblFlowersInventoryLeftOver "

        lngFlowersInventoryLeftOver = Long.Parse(GetScalar(strSQLString))

        ' Equal candidates fall through to the Else branch, which returns the same value.
        If (lngFlowersInventory > lngFlowersInventoryLeftOver) Then
            Return lngFlowersInventory
        Else
            Return lngFlowersInventoryLeftOver
        End If
    End Function

    ''' <summary>
    ''' Receives a single box for one purchase line in one transaction. It checks that the line
    ''' still has boxes outstanding, bumps the line's received and label counters, and inserts one
    ''' tblFlowersInventory row. POType selects the flower or product line table and is stored as
    ''' the box's BoxType.
    ''' </summary>
    Public Function ReceiveFlowerBox(ByVal ZoneId As Integer, ByVal POType As Integer, ByVal POLineId As Integer, ByVal ForeignBarcode As String) As Long
        Dim objComm As New SqlClient.SqlCommand
        Dim strSQLString As String

        objComm.Connection = New SqlClient.SqlConnection(Me.ConnString)
        objComm.Connection.Open()
        objComm.Transaction = objComm.Connection.BeginTransaction
        objComm.CommandType = CommandType.Text

        Try
            Dim iPack As Integer
            Dim iBoxList As Integer
            ' The box id is computed through GetScalar before any write, outside this transaction.
            Dim lBoxId = GetNextFlowerBoxID()

            'GetPack and BoxType
            If POType = POTypes.Flowers Then
                ' Pack and the outstanding count are read through GetScalar, not through objComm.
                iPack = Integer.Parse(Me.GetScalar("SELECT Pack FROM tblFlowerOrderLines WHERE POLineId = " + POLineId.ToString()))
                iBoxList = Integer.Parse(Me.GetScalar("SELECT (Boxes - BoxesReceived) FROM tblFlowerOrderLines WHERE POLineId = " + POLineId.ToString()))

            ElseIf POType = POTypes.Products Then
                iPack = Integer.Parse(Me.GetScalar("SELECT Pack FROM tblProductOrderLines WHERE POLineId = " + POLineId.ToString()))
                iBoxList = Integer.Parse(Me.GetScalar("SELECT (Boxes - BoxesReceived) FROM tblProductOrderLines WHERE POLineId = " + POLineId.ToString()))

            End If

            ' Only a positive outstanding count lets the receive continue. Boxes 10 with
            ' BoxesReceived 10 gives 0, which throws and rolls back.
            If iBoxList > 0 Then
            Else
                Throw New Exception("Error: There are no boxes to be received.")
            End If

            If POType = POTypes.Flowers Then

                strSQLString = "UPDATE tblFlowerOrderLines SET "

            ElseIf POType = POTypes.Products Then
                strSQLString = "UPDATE tblProductOrderLines SET "
            End If

            ' Each received box advances LabelsPrinted and BoxesReceived by one and stamps
            ' DateLabelsPrinted with the server time.
            strSQLString &= "  DateLabelsPrinted = GetDate(), "
            strSQLString &= "  LabelsPrinted = LabelsPrinted + 1, "
            strSQLString &= "  BoxesReceived = BoxesReceived + 1 "
            strSQLString &= " WHERE POLineId = " + POLineId.ToString()

            objComm.CommandText = strSQLString
            objComm.ExecuteNonQuery()


            strSQLString = " INSERT INTO tblFlowersInventory ("
            strSQLString &= " BoxId, CompanyId, POLineId, BoxType, InPhysicalInventory, Pack, ZoneId, ForeignBarcode "
            strSQLString &= " ) VALUES ( "
            ' The row gets CompanyId 0 and InPhysicalInventory 1. No StatusId, InventoryItemId or
            ' approval columns are written here.
            strSQLString += FormatSQLString(lBoxId) + ","
            strSQLString += "0,"
            strSQLString += FormatSQLString(POLineId.ToString()) + ","
            strSQLString += FormatSQLString(POType) + ","
            strSQLString += "1,"
            strSQLString += FormatSQLString(iPack) + ","
            strSQLString += FormatSQLString(ZoneId) + ","
            strSQLString += FormatSQLString(ForeignBarcode)
            strSQLString += " )"

            objComm.CommandText = strSQLString
            objComm.ExecuteNonQuery()

            objComm.Transaction.Commit()

        Catch ex As Exception
            objComm.Transaction.Rollback()
            Throw ex
        Finally
            ' The connection may not be open if Open itself threw, so Close is guarded by its
            ' state.
            If objComm.Connection.State = ConnectionState.Open Then
                objComm.Connection.Close()
            End If
            objComm.Connection.Dispose()
            objComm.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Adds every identifier in the list to tblInventoryBoxIdentifiers with the server time and
    ''' CreatedBy, leaving DateAssigned and AssignedBy NULL. All inserts share one transaction, so
    ''' any failed insert rolls back the whole list. An empty list commits nothing.
    ''' </summary>
    Public Sub InsertInventoryBoxIdentifiers(ByVal BoxesIdentifiers As List(Of String), ByVal CreatedBy As String)
        Dim objConn As New SqlClient.SqlConnection(Me.ConnString)
        Dim objCommand As New SqlClient.SqlCommand
        Dim objTrans As SqlTransaction
        Dim strSQLString As String = ""
        Try
            objConn.Open()
            objTrans = objConn.BeginTransaction
            objCommand.Connection = objConn
            objCommand.Transaction = objTrans
            objCommand.CommandType = CommandType.Text

            For Each strBoxIdentifier As String In BoxesIdentifiers
                strSQLString = " INSERT INTO tblInventoryBoxIdentifiers ("
                strSQLString &= " InventoryBoxIdentifier, DateCreated, CreatedBy, DateAssigned, AssignedBy "
                strSQLString &= " ) VALUES ( "
                strSQLString += FormatSQLString(strBoxIdentifier) + ","
                strSQLString += "GETDATE(),"
                strSQLString += FormatSQLString(CreatedBy) + ","
                strSQLString += "NULL,"
                strSQLString += "NULL"
                strSQLString += " )"
                objCommand.CommandText = strSQLString
                objCommand.ExecuteNonQuery()
            Next
            objTrans.Commit()
        Catch ex As Exception
            objTrans.Rollback()
            Throw ex
        Finally
            objConn.Close()
            objConn.Dispose()
            objCommand.Dispose()
            objTrans.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Create and load all the boxes for the product order that come associated with
    ''' a flower shipment, receiving all of them
    ''' </summary>
    ''' <param name="FlowerOrderId"></param>
    ''' <param name="ZoneId"></param>
    ''' <param name="CompanyId"></param>
    ''' <param name="ApprovedBy"></param>
    ''' <param name="Command"></param>
    ''' <remarks></remarks>
    Public Sub LoadBoxesInFlowersInventoryByProductPurchaseOrder(ByVal FlowerOrderId As Integer, ByVal ZoneId As Integer, ByVal CompanyId As Integer, ByVal ApprovedBy As String, ByRef Command As SqlCommand)
        ' Uses only the caller's Command, so everything here joins the caller's transaction and
        ' the caller must commit. For each product order line of the flower order, it raises the
        ' line's received counters and adds one row per box to an in-memory table. It then sends
        ' that table to the SaveFlowersInventory procedure and finally stamps the order as
        ' received.
        Dim strSQLString As String
        Dim oDBManagerSettings As New DBManagerSettings(Me.ConnString)
        Dim oDBManagerProcurement As New DBManagerProcurement(Me.ConnString)
        ' This second instance exists only to call ReceiveProductOrderFromFlowerOrderShipment. It
        ' is given the same Command, so its statements run in the same transaction.
        Dim oDBManagerInventories As New DBManagerInventories(Me.ConnString)

        Dim drSettings As DataRow

        Dim intDefaultStatusId As Integer
        Dim dtProductOrderLinesPOLine As DataTable
        Dim drFlowersInventoryBoxIds As DataRow
        Dim intBoxCounter, intBoxIdCounter As Integer
        Dim strInventoryItem As String
        Dim lstInventoryItems As List(Of String)

        ' The 900-second timeout stays on the caller's command after this method returns.
        Command.CommandTimeout = 900
        Command.CommandType = CommandType.Text
        Try
            'Create new table to store the Boxes to be received 
            dtProductOrderLinesPOLine = New DataTable()
            ' The DataTable created on the previous statement is replaced by the one the
            ' procurement manager returns.
            dtProductOrderLinesPOLine = oDBManagerProcurement.GetProductOrderLinesForInventoryAdditionDataTable(FlowerOrderId, Command)

            Dim dtFlowerInventory As New DataTable("FlowersInventory")
            GetFlowersInventoryDataTableStructure(dtFlowerInventory)

            drSettings = oDBManagerSettings.GetInventorySettings(Command)

            ' The default status comes from the inventory settings row read on the caller's
            ' command. Every box row built below gets this status, whether or not the line was
            ' inspected.
            intDefaultStatusId = Integer.Parse(drSettings("DefaultStatusId"))

            'Create a instance of DataAdapter to get the structure from SP that is passed the tvpFlowersInventory
            Dim objDataAdapter As New SqlClient.SqlDataAdapter
            intBoxCounter = 1

            'Update the fields 'LabelsPrinted' and 'DateLabelsPrinted' in tblProductOrderLines
            For Each drProductOrderLines As DataRow In dtProductOrderLinesPOLine.Rows

                'Update the flower
                strSQLString = "UPDATE tblProductOrderLines SET"
                ' The application server's local time is written with the seconds zeroed, so
                ' 14:37:52 becomes T14:37:00.
                strSQLString &= " DateLabelsPrinted = '" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture) & "'"
                strSQLString &= ", LabelsPrinted = LabelsPrinted + 1"
                ' The whole line's box count is added at once, because all of the line's boxes are
                ' received in this call.
                strSQLString &= ", BoxesReceived = BoxesReceived + " & drProductOrderLines("Boxes").ToString
                strSQLString &= " WHERE POLineId = " & drProductOrderLines("POLineId").ToString()

                Command.CommandText = strSQLString
                Command.ExecuteNonQuery()

                ' Reset for each PO line, so the uniqueness check below only spans boxes of the
                ' same line.
                lstInventoryItems = New List(Of String)

                'Get the inventoryItemId from tblPurchaseOrderInventoryItems
                Dim dtInventoryItems As New DataTable
                strSQLString = " SELECT * FROM tblPurchaseOrderInventoryItems WHERE POLineId = " & drProductOrderLines("POLineId").ToString
                strSQLString &= " AND POTypeId = 1"
                ' Reads this line's inventory item links with POTypeId 1, the product-order links,
                ' on the caller's command.
                dtInventoryItems = Me.GetDataTable(strSQLString, Command)


                'Load in inventory the boxes to be received
                For intBoxIdCounter = 1 To drProductOrderLines("Boxes")

                    For Each drInventoryItem As DataRow In dtInventoryItems.Rows
                        strInventoryItem = drInventoryItem("InventoryItemId").ToString
                        'Validate duplicated inventoryItem in flowers inventory
                        If Not lstInventoryItems.Contains(strInventoryItem) Then
                            'If is not duplicated, then add the boxIdentifier
                            lstInventoryItems.Add(strInventoryItem)
                            Exit For
                        End If
                    Next



                    'Create new row available in the table to insert new flowers in inventory
                    drFlowersInventoryBoxIds = dtFlowerInventory.NewRow()
                    ' Id is a running number across all lines of the order and is not reset per
                    ' line, so two lines of 3 and 2 boxes produce Ids 1 to 5. BoxId is -1 because
                    ' this method never computes real box ids.
                    drFlowersInventoryBoxIds("Id") = intBoxCounter
                    drFlowersInventoryBoxIds("BoxId") = -1
                    ' Each row carries the line's total Boxes, not a per-box value.
                    drFlowersInventoryBoxIds("Boxes") = drProductOrderLines("Boxes")
                    drFlowersInventoryBoxIds("POLineId") = drProductOrderLines("POLineId").ToString
                    drFlowersInventoryBoxIds("InventoryItemId") = strInventoryItem
                    drFlowersInventoryBoxIds("CompanyId") = CompanyId
                    drFlowersInventoryBoxIds("Pack") = drProductOrderLines("Pack")
                    drFlowersInventoryBoxIds("ZoneId") = ZoneId
                    drFlowersInventoryBoxIds("StatusId") = intDefaultStatusId
                    drFlowersInventoryBoxIds("ApprovedBy") = ApprovedBy
                    dtFlowerInventory.Rows.Add(drFlowersInventoryBoxIds)
                    ' Marks the new row as Unchanged immediately, so the table holds no pending
                    ' additions when it is handed to the adapter.
                    dtFlowerInventory.AcceptChanges()
                    intBoxCounter = intBoxCounter + 1

                Next

            Next

            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "SaveFlowersInventory"
            ' The whole DataTable is sent as the table-valued parameter @FlowersInventory. SQL
            ' Server binds table-valued parameter columns by position, so the column order set in
            ' GetFlowersInventoryDataTableStructure must match the procedure's table type.
            Command.Parameters.AddWithValue("@FlowersInventory", dtFlowerInventory)

            'Add the table structure from SP to a new Data Table
            objDataAdapter.SelectCommand = Command
            ' Fill executes the procedure and loads any result set it returns into the same
            ' dtFlowerInventory.
            objDataAdapter.Fill(dtFlowerInventory)

            ' Parameters, text and type are reset, so later text statements on the shared command
            ' do not carry the table parameter.
            Command.Parameters.Clear()
            Command.CommandText = ""
            Command.CommandType = CommandType.Text

            'Mark the Flower Order as Received
            oDBManagerInventories.ReceiveProductOrderFromFlowerOrderShipment(dtProductOrderLinesPOLine, ApprovedBy, Command)


        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Receives all boxes of one flower purchase line on the caller's command and transaction. It
    ''' raises the line's counters and inserts one tblFlowersInventory row per box, with the next
    ''' box id and an inventory item not yet used. It then writes the last box id used back to
    ''' [Settings.Inventory].
    ''' </summary>
    Public Sub LoadBoxesInFlowersInventoryByFlowerPurchaseOrder(ByRef FlowerPurchaseOrderLine As FlowerPurchaseOrderLine, ByVal ZoneId As Integer, ByVal CompanyId As Integer, ByVal ApprovedBy As String, ByRef Command As SqlCommand)
        Dim strSQLString As String
        Dim oDBManagerSettings As New DBManagerSettings(Me.ConnString)
        Dim intBoxCount As Integer
        Dim intFlowersInventoryBoxId As Integer
        Dim intFlowersInventoryLeftOverBoxId As Integer
        Dim intDefaultStatusId As Integer
        Dim blnDateInspected As Boolean = False
        Dim drSettings As DataRow
        Dim objReturnValue As Object
        Dim strInventoryItem As String
        Dim intCount As Integer
        Command.CommandType = CommandType.Text
        Command.CommandTimeout = 900

        Try
            drSettings = oDBManagerSettings.GetInventorySettings(Command)

            'Reads current FlowersInventoryBoxId for company
            intFlowersInventoryBoxId = Integer.Parse(drSettings("FlowersInventoryBoxId"))

            ' The next box id is the settings counter plus one, but never below the id GetNextID
            ' gives for this company in tblFlowersInventoryLeftOver. A counter of 500 with a
            ' leftover next id of 480 gives 501; with a leftover next id of 520 it gives 520.
            intFlowersInventoryBoxId = intFlowersInventoryBoxId + 1
            intFlowersInventoryLeftOverBoxId = GetNextID("tblFlowersInventoryLeftOver", "BoxId", "CompanyId", CStr(CompanyId))

            If intFlowersInventoryBoxId < intFlowersInventoryLeftOverBoxId Then
                intFlowersInventoryBoxId = intFlowersInventoryLeftOverBoxId
            End If

            'Update the flower
            strSQLString = "UPDATE tblFlowerOrderLines SET"
            strSQLString &= " DateLabelsPrinted = '" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture) & "'"
            strSQLString &= ", LabelsPrinted = LabelsPrinted + 1"
            ' BoxesReceived grows by the line's full Boxes in one statement, while LabelsPrinted
            ' grows by one per call.
            strSQLString &= ", BoxesReceived = BoxesReceived + " & FlowerPurchaseOrderLine.Boxes.ToString
            strSQLString &= " WHERE POLineId = " & FlowerPurchaseOrderLine.Id.ToString
            Command.CommandText = strSQLString
            Command.ExecuteNonQuery()

            intDefaultStatusId = Integer.Parse(drSettings("DefaultStatusId"))

            strSQLString = "  SELECT DateInspected FROM tblFlowerOrderLines "
            strSQLString &= " WHERE POLineId = " & FlowerPurchaseOrderLine.Id.ToString

            objReturnValue = GetScalar(strSQLString, Command)

            ' A missing row and a NULL DateInspected both count as not inspected.
            If objReturnValue Is Nothing Then
                blnDateInspected = False
            ElseIf (objReturnValue Is DBNull.Value) Then
                blnDateInspected = False
            Else
                blnDateInspected = True
            End If

            ' With Boxes 0, the loop is skipped and the settings counter below is left untouched.
            For intBoxCount = 1 To FlowerPurchaseOrderLine.Boxes

                Dim dtpOLinesInvItems As New DataTable()

                ' The item list is read again for every box on the same command, so it sees the
                ' inserts made for earlier boxes in this transaction.
                strSQLString = " SELECT * FROM tblPurchaseOrderInventoryItems WHERE POLineId = " & FlowerPurchaseOrderLine.Id.ToString
                strSQLString &= " AND POTypeId = 0"

                dtpOLinesInvItems = Me.GetDataTable(strSQLString, Command)
                For Each drInventoryItem As DataRow In dtpOLinesInvItems.Rows
                    strInventoryItem = drInventoryItem("InventoryItemId").ToString

                    ' An item counts as used once any tblFlowersInventory row holds it. Because
                    ' the previous box's row is already inserted, consecutive boxes take different
                    ' items: items A, B and C with A already received give the first box B and the
                    ' second C.
                    strSQLString = " SELECT COUNT(*) FROM tblFlowersInventory WHERE InventoryItemId = " & Me.FormatSQLString(strInventoryItem)
                    Command.CommandText = strSQLString
                    intCount = CInt(Command.ExecuteScalar())

                    If intCount = 0 Then               'Take the first inventory item not used yet
                        Exit For
                    End If

                Next

                strSQLString = "INSERT INTO tblFlowersInventory "
                strSQLString &= "(BoxId, CompanyId, POLineId, BoxType, InPhysicalInventory, Pack, ZoneId, StatusId, DateApproved, ApprovedBy, InventoryItemId) VALUES "

                ' An inspected line forces status 2, with the approval time and approver, whatever
                ' the default status is.
                If blnDateInspected Then
                    strSQLString &= "(" &
                                    intFlowersInventoryBoxId.ToString &
                                    "," &
                                    CompanyId.ToString & "," & FlowerPurchaseOrderLine.Id.ToString &
                                    ",0," &
                                    "1," &
                                    FlowerPurchaseOrderLine.Pack.ToString &
                                    "," &
                                    ZoneId.ToString &
                                    ",2,GETDATE(),'" & Replace(ApprovedBy, "'", "''") & "', " & Me.FormatSQLString(strInventoryItem) & ")"
                Else
                    ' For a line that was not inspected, default status 1 leaves DateApproved and
                    ' ApprovedBy NULL, while default status 2 stamps them.
                    If intDefaultStatusId = 1 Then
                        strSQLString &= "(" &
                                        intFlowersInventoryBoxId.ToString & "," &
                                        CompanyId.ToString & "," &
                                        FlowerPurchaseOrderLine.Id.ToString & "," &
                                        "0," &
                                        "1," &
                                        FlowerPurchaseOrderLine.Pack.ToString & "," &
                                        ZoneId.ToString & "," &
                                        intDefaultStatusId.ToString & "," &
                                        "NULL,NULL, " & Me.FormatSQLString(strInventoryItem) & ")"
                    ElseIf intDefaultStatusId = 2 Then
                        strSQLString &= "(" &
                                        intFlowersInventoryBoxId.ToString & "," &
                                        CompanyId.ToString & "," &
                                        FlowerPurchaseOrderLine.Id.ToString & "," &
                                        "0," &
                                        "1," &
                                        FlowerPurchaseOrderLine.Pack.ToString & "," &
                                        ZoneId.ToString & "," &
                                        intDefaultStatusId.ToString & "," &
                                        "GETDATE()" & ",'" & Replace(ApprovedBy, "'", "''") & "', " & Me.FormatSQLString(strInventoryItem) & ")"

                    End If
                End If

                Command.CommandText = strSQLString
                Command.ExecuteNonQuery()

                ' After the loop, the counter points one past the last id used.
                intFlowersInventoryBoxId = intFlowersInventoryBoxId + 1

            Next

            If FlowerPurchaseOrderLine.Boxes > 0 Then
                ' Stepping back one stores the last id actually assigned. Starting at 501 with 3
                ' boxes uses 501 to 503 and ends the counter at 504; 503 is stored, and the next
                ' receive reads 503 and starts at 504.
                intFlowersInventoryBoxId = intFlowersInventoryBoxId - 1

                strSQLString = "UPDATE [Settings.Inventory] SET FlowersInventoryBoxId = " & intFlowersInventoryBoxId.ToString() & "WHERE Id = 0"
                Command.CommandText = strSQLString
                Command.ExecuteNonQuery()
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Receives all boxes of a hardgood purchase line on the caller's command. It inserts one
    ''' tblHardgoodsInventory row per box, with ids from GetNextID for the company, then updates the
    ''' line's counters. Nothing is committed here.
    ''' </summary>
    Public Sub LoadBoxesInHardgoodsInventory(ByRef HardgoodPurchaseOrderLine As HardgoodPurchaseOrderLine, ByVal ZoneId As Integer, ByVal CompanyId As Integer, ByVal ApprovedBy As String, ByRef Command As SqlCommand)
        Try
            Dim strSQLString As String
            Dim intBoxCount As Integer
            ' Ids are taken once and incremented locally, so the boxes of one call get consecutive
            ' ids. The settings counter plays no part for hardgoods.
            Dim intHardgoodsInventoryBoxId As Integer = GetNextID("tblHardgoodsInventory", "BoxId", "CompanyId", CStr(CompanyId))

            For intBoxCount = 1 To HardgoodPurchaseOrderLine.Boxes
                strSQLString = "INSERT INTO tblHardgoodsInventory "
                strSQLString &= "(BoxId, CompanyId, POLineId, InPhysicalInventory, Pack, ZoneId) VALUES "
                strSQLString &= "(" & intHardgoodsInventoryBoxId.ToString & "," & CompanyId.ToString & "," & HardgoodPurchaseOrderLine.Id.ToString & ",1," & HardgoodPurchaseOrderLine.Pack.ToString & "," & ZoneId.ToString & ")"
                Command.CommandText = strSQLString
                Command.ExecuteNonQuery()

                intHardgoodsInventoryBoxId = intHardgoodsInventoryBoxId + 1
            Next

            strSQLString = "UPDATE tblHardgoodOrderLines SET "
            strSQLString &= " LabelsPrinted = LabelsPrinted + 1"
            ' BoxesReceived is recomputed as the number of inventory rows for the line rather than
            ' incremented: 2 rows already present plus 3 new ones gives 5.
            strSQLString &= ",BoxesReceived = (SELECT COUNT(*) FROM tblHardgoodsInventory WHERE POLineId = tblHardgoodOrderLines.POLineId)"
            strSQLString &= " WHERE POLineId = " & HardgoodPurchaseOrderLine.Id.ToString
            Command.CommandText = strSQLString
            Command.ExecuteNonQuery()

            strSQLString = "UPDATE tblHardgoodOrderLines SET "
            strSQLString &= " DateLabelsPrinted = '" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture) & "'"
            strSQLString &= " WHERE POLineId = " & HardgoodPurchaseOrderLine.Id.ToString
            ' DateLabelsPrinted only gets a value the first time; later receipts keep the original
            ' date.
            strSQLString &= " AND DateLabelsPrinted IS NULL "
            Command.CommandText = strSQLString
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Marks a flower purchase order received on the caller's command. DateReceived is set only if
    ''' it is still empty, DateClosed is set every time, and one history row is added. The times
    ''' come from dbo.GetDateApplyingOffsetTimeZone applied to the database server's UTC clock.
    ''' </summary>
    Public Sub ReceiveFlowerOrder(ByRef FlowerPurchaseOrder As FlowerPurchaseOrder, ByRef Command As SqlCommand)
        Dim objStrBuilder As New StringBuilder

        Try
            objStrBuilder.Clear()
            objStrBuilder.Append("UPDATE tblFlowerOrders SET DateReceived = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            objStrBuilder.AppendFormat(" WHERE FlowerOrderId = {0}", FlowerPurchaseOrder.Id.ToString())
            ' Keeps the first receipt time when the order is received again.
            objStrBuilder.Append(" AND DateReceived IS NULL")
            Command.CommandText = objStrBuilder.ToString()
            Command.ExecuteNonQuery()

            objStrBuilder.Clear()
            ' DateClosed has no IS NULL guard, so repeated calls move it to the time of the latest
            ' call.
            objStrBuilder.Append("UPDATE tblFlowerOrders SET DateClosed = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            objStrBuilder.AppendFormat(" WHERE FlowerOrderId = {0}", FlowerPurchaseOrder.Id.ToString())
            Command.CommandText = objStrBuilder.ToString()
            Command.ExecuteNonQuery()

            objStrBuilder.Clear()
            objStrBuilder.Append("INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, ")
            objStrBuilder.Append("FieldName, OldValue, NewValue, Product, LogDate) VALUES ")
            ' ChangedBy is the order's CreatedBy, formatted by FormatSQLString, and Product is
            ' NULL.
            objStrBuilder.AppendFormat("({0}, {1}, 'Order Received', 'Opened', 'Received', NULL, dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()))", FlowerPurchaseOrder.Id.ToString(), FormatSQLString(FlowerPurchaseOrder.CreatedBy))
            Command.CommandText = objStrBuilder.ToString()
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Issues the same three statements as ReceiveFlowerOrder. Product purchase orders also have
    ''' their headers in tblFlowerOrders, matched by FlowerOrderId = ProductPurchaseOrder.Id.
    ''' </summary>
    Public Sub ReceiveProductOrder(ByRef ProductPurchaseOrder As ProductPurchaseOrder, ByRef Command As SqlCommand)
        Dim objStrBuilder As New StringBuilder

        Try
            objStrBuilder.Clear()
            objStrBuilder.Append("UPDATE tblFlowerOrders SET DateReceived = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            objStrBuilder.AppendFormat(" WHERE FlowerOrderId = {0}", ProductPurchaseOrder.Id.ToString())
            objStrBuilder.Append(" AND DateReceived IS NULL")
            Command.CommandText = objStrBuilder.ToString()
            Command.ExecuteNonQuery()

            objStrBuilder.Clear()
            objStrBuilder.Append("UPDATE tblFlowerOrders SET DateClosed = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            objStrBuilder.AppendFormat(" WHERE FlowerOrderId = {0}", ProductPurchaseOrder.Id.ToString())
            Command.CommandText = objStrBuilder.ToString()
            Command.ExecuteNonQuery()

            objStrBuilder.Clear()
            objStrBuilder.Append("INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, ")
            objStrBuilder.Append("FieldName, OldValue, NewValue, Product, LogDate) VALUES")
            objStrBuilder.AppendFormat("({0},{1}, 'Order Received', 'Opened', 'Received', NULL, dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()))", ProductPurchaseOrder.Id.ToString(), FormatSQLString(ProductPurchaseOrder.CreatedBy))
            Command.CommandText = objStrBuilder.ToString()
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same stamping as ReceiveFlowerOrder, but takes the order id from the
    ''' FlowerOrderId column of the table's first row and attributes the history row to CreatedBy. A
    ''' table with no rows fails on Rows(0).
    ''' </summary>
    Public Sub ReceiveProductOrderFromFlowerOrderShipment(ByVal dtFlowersInventory As DataTable, ByVal CreatedBy As String, ByRef Command As SqlCommand)
        Dim objStrBuilder As New StringBuilder

        Try
            Dim drFlowerOrder As DataRow = dtFlowersInventory.Rows(0)

            objStrBuilder.Clear()
            objStrBuilder.Append("UPDATE tblFlowerOrders SET DateReceived = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            objStrBuilder.AppendFormat(" WHERE FlowerOrderId = {0}", drFlowerOrder("FlowerOrderId").ToString())
            objStrBuilder.Append(" AND DateReceived IS NULL")
            Command.CommandText = objStrBuilder.ToString()
            Command.ExecuteNonQuery()

            objStrBuilder.Clear()
            objStrBuilder.Append("UPDATE tblFlowerOrders SET DateClosed = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            objStrBuilder.AppendFormat(" WHERE FlowerOrderId = {0}", drFlowerOrder("FlowerOrderId").ToString())
            Command.CommandText = objStrBuilder.ToString()
            Command.ExecuteNonQuery()

            objStrBuilder.Clear()
            objStrBuilder.Append("INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, ")
            objStrBuilder.Append("FieldName, OldValue, NewValue, Product, LogDate) VALUES ")
            objStrBuilder.AppendFormat("({0},{1}, 'Order Received', 'Opened', 'Received', NULL, dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()))", drFlowerOrder("FlowerOrderId").ToString(), FormatSQLString(CreatedBy))
            Command.CommandText = objStrBuilder.ToString()
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Issues exactly the statements of ReceiveFlowerOrder for the given order, on the caller's
    ''' command.
    ''' </summary>
    Public Sub ReceiveFlowerOrderFromFlowerOrderShipment(ByRef FlowerPurchaseOrder As FlowerPurchaseOrder, ByRef Command As SqlCommand)
        Dim objStrBuilder As New StringBuilder

        Try
            objStrBuilder.Clear()
            objStrBuilder.Append("UPDATE tblFlowerOrders SET DateReceived = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            objStrBuilder.AppendFormat(" WHERE FlowerOrderId = {0}", FlowerPurchaseOrder.Id.ToString())
            objStrBuilder.Append(" AND DateReceived IS NULL")
            Command.CommandText = objStrBuilder.ToString()
            Command.ExecuteNonQuery()

            objStrBuilder.Clear()
            objStrBuilder.Append("UPDATE tblFlowerOrders SET DateClosed = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            objStrBuilder.AppendFormat(" WHERE FlowerOrderId = {0}", FlowerPurchaseOrder.Id.ToString())
            Command.CommandText = objStrBuilder.ToString()
            Command.ExecuteNonQuery()

            objStrBuilder.Clear()
            objStrBuilder.Append("INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, ")
            objStrBuilder.Append("FieldName, OldValue, NewValue, Product, LogDate) VALUES")
            objStrBuilder.AppendFormat("({0},{1}, 'Order Received', 'Opened', 'Received', NULL, dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()))", FlowerPurchaseOrder.Id.ToString(), FormatSQLString(FlowerPurchaseOrder.CreatedBy))
            Command.CommandText = objStrBuilder.ToString()
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Hardgood counterpart of ReceiveFlowerOrder, writing to tblHardgoodOrders and
    ''' tblHardgoodOrdersAndChanges. DateReceived is set only when empty, DateClosed on every call,
    ''' and one history row is added.
    ''' </summary>
    Public Sub ReceiveHardgoodOrder(ByRef HardgoodPurchaseOrder As HardgoodPurchaseOrder, ByRef Command As SqlCommand)
        Dim objStrBuilder As New StringBuilder

        Try
            objStrBuilder.Append("UPDATE tblHardgoodOrders SET DateReceived = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            objStrBuilder.AppendFormat(" WHERE HardgoodOrderId = {0}  AND DateReceived IS NULL", HardgoodPurchaseOrder.Id.ToString())
            Command.CommandText = objStrBuilder.ToString()
            Command.ExecuteNonQuery()

            objStrBuilder.Clear()
            objStrBuilder.Append("UPDATE tblHardgoodOrders SET DateClosed = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            objStrBuilder.AppendFormat(" WHERE HardgoodOrderId = {0}", HardgoodPurchaseOrder.Id.ToString())
            Command.CommandText = objStrBuilder.ToString()
            Command.ExecuteNonQuery()

            objStrBuilder.Clear()
            objStrBuilder.Append("INSERT INTO tblHardgoodOrdersAndChanges (HardgoodOrderId, ChangedBy, FieldName, OldValue, NewValue, Product, LogDate) VALUES")
            objStrBuilder.AppendFormat("({0},'{1}',{2},{3},{4},{5},{6})", HardgoodPurchaseOrder.Id.ToString(), FormatSQLString(HardgoodPurchaseOrder.CreatedBy), "'Order Received'", "'Opened'", "'Received'", "NULL", "dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())")
            Command.CommandText = objStrBuilder.ToString()
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Sub

#End Region

#End Region

#Region "Flowers Inventory Return"

    ''' <summary>
    ''' Records returned stems for flower purchase lines in one transaction. POLineIds and
    ''' StemsToReturn are parallel lists matched by position. Each non-negative count overwrites the
    ''' line's StemsReturned and is logged together with the old value. The call throws, and rolls
    ''' back, if a line's due date lies further in the past than the allowed hours.
    ''' </summary>
    Public Function SaveFlowersInventoryReturn(ByVal FlowerOrderId As Integer, ByVal POLineIds As List(Of Integer), ByVal StemsToReturn As List(Of Integer), ByVal ChangedBy As String) As Boolean
        Dim objConn As New SqlClient.SqlConnection(Me.ConnString)
        Dim objComm As New SqlClient.SqlCommand
        Dim objTrans As SqlTransaction
        Dim strSQLString As String = ""
        Dim intCurrent As Integer

        Dim intPOLineId, intPack As Integer
        Dim dtPOLinesDataTable As New DataTable
        Dim objDBManagerProcu As New DBManagerProcurement(Me.ConnString)
        Dim objDBManagerSettings As New DBManagerSettings(Me.ConnString)
        Dim drPOLines() As DataRow
        Dim intBoxesReceived, intBoxes As Integer
        Dim dtDueDate As Date?
        Dim blnResult As Boolean = True
        Dim strFlowerName, strStemsReturned As String
        Dim orderDueDate As DateTime
        Dim dateLimit As DateTime
        ' Allowed hours since the due date: 48, unless the HoursForReturns setting overrides it.
        Dim dHours As Double = 48
        ' The current time in the database's configured zone, used as "now" in the deadline check.
        dateLimit = GetDateInAzureEnvironment()

        ' The line data, including StemsPerBox, BoxesReceived, Boxes, Name, StemsReturned and
        ' DueDate, is loaded before the transaction starts.
        dtPOLinesDataTable = objDBManagerProcu.GetFlowerOrderLinesDateTable(FlowerOrderId, Nothing)
        Dim result = objDBManagerSettings.GetTransactionTimes()
        If (Not result Is Nothing And result.Rows.Count > 0) Then
            ' TryParse writes into dHours before IIf picks a branch. A parsable "72" leaves 72 and
            ' IIf returns it; text that does not parse leaves 0 in dHours, and IIf returns 48.
            dHours = IIf(Double.TryParse(result.Rows(0)("HoursForReturns").ToString(), dHours), dHours, 48)
        End If

        Try
            objConn.Open()
            objTrans = objConn.BeginTransaction
            objComm.Connection = objConn
            objComm.Transaction = objTrans
            objComm.CommandType = CommandType.Text


            For Each iValueStemsReturned As Integer In StemsToReturn
                dtDueDate = Nothing
                blnResult = True
                ' A negative count skips that position. The index still advances below, so
                ' StemsToReturn {-1, 30} applies 30 to POLineIds(1).
                If Not (iValueStemsReturned < 0) Then
                    intPOLineId = POLineIds(intCurrent)
                    drPOLines = dtPOLinesDataTable.Select("POLineId = " + intPOLineId.ToString())

                    For Each row As DataRow In drPOLines
                        intPack = CInt(row("StemsPerBox"))
                        intBoxesReceived = CInt(row("BoxesReceived"))
                        intBoxes = CInt(row("Boxes"))
                        strFlowerName = row("Name").ToString().Trim()
                        strStemsReturned = row("StemsReturned").ToString().Trim()
                        orderDueDate = CDate(row("DueDate"))
                        ' A due date on a Friday or Saturday adds an extra 72 or 96 hours to the
                        ' allowance.
                        If orderDueDate.DayOfWeek.ToString() = "Friday" Then
                            dHours = dHours + 72
                        ElseIf orderDueDate.DayOfWeek.ToString() = "Saturday" Then
                            dHours = dHours + 96
                        End If
                        ' Only whole elapsed days count. With a 48-hour allowance, 2 days 15 hours
                        ' counts as 48 and is allowed, while 3 days counts as 72 and throws,
                        ' rolling back every line already updated in this call.
                        If ((dateLimit - orderDueDate).Days * 24) > dHours Then
                            Throw New Exception("Se ha excedido el tiempo límite para ejecutar esta acción.")
                        End If
                    Next

                    ' StemsReturned is replaced, not added to, and DateReturned takes the server
                    ' time.
                    strSQLString = " UPDATE tblFlowerOrderLines SET StemsReturned = " & iValueStemsReturned.ToString
                    strSQLString &= " ,DateReturned = GETDATE() "
                    strSQLString &= " WHERE POLineId = " & intPOLineId.ToString
                    objComm.CommandText = strSQLString
                    objComm.ExecuteNonQuery()

                    Dim strFieldName As String = "Tallos Retornados"
                    ' The old value is the StemsReturned read into the DataTable before the
                    ' transaction, and the flower name is logged as Product.
                    Dim strOldValue As String = strStemsReturned.ToString()
                    Dim strNewValue As String = iValueStemsReturned.ToString()

                    strSQLString = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, "
                    strSQLString &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                    strSQLString &= FlowerOrderId.ToString() & ","
                    strSQLString &= Me.FormatSQLString(ChangedBy) & ","
                    strSQLString &= Me.FormatSQLString(strFieldName) & " ," & Me.FormatSQLString(strOldValue) & "," & Me.FormatSQLString(strNewValue) & ","
                    strSQLString &= Me.FormatSQLString(strFlowerName) & ","
                    strSQLString &= "GETDATE()"
                    strSQLString &= ")"
                    objComm.CommandText = strSQLString
                    objComm.ExecuteNonQuery()
                End If
                intCurrent += 1
            Next

            objTrans.Commit()
            ' The function either returns True here or lets the exception propagate.
            blnResult = True
        Catch ex As Exception
            objTrans.Rollback()
            blnResult = False
            Throw ex
        Finally
            objConn.Close()
            objConn.Dispose()
            objComm.Dispose()
            objTrans.Dispose()
        End Try
        Return blnResult
    End Function

#End Region

#Region "Moves"

    ''' <summary>
    ''' Local time as computed by dbo.GetDateApplyingOffsetTimeZone from the database's UTC clock.
    ''' If the query or the parse fails, it falls back to this machine's UTC time minus five hours.
    ''' </summary>
    Public Function GetDateInAzureEnvironment() As DateTime
        Dim objDataTable As New DataTable
        Dim strSQLString As String

        Try
            strSQLString = "SELECT [dbo].[GetDateApplyingOffsetTimeZone]((GETUTCDATE()))"
            objDataTable = Me.GetDataTable(strSQLString)
            ' The value is rendered as text and parsed back using the current culture.
            Dim utcNow As DateTime = DateTime.Parse(objDataTable.Rows(0).Item(0).ToString())

            Return utcNow

        Catch ex As Exception
            Return DateTime.UtcNow.AddHours(-5)
        End Try
    End Function

    ''' <summary>
    ''' Marks the comma-separated flower order ids as received in one transaction: DateReceived
    ''' where it is still empty, DateClosed for all of them, and one history row per id. A blank or
    ''' whitespace-only string runs nothing, and the function returns its default, False.
    ''' </summary>
    Public Function AcceptFlowersPO(ByVal POOrderIds As String, ByVal UserName As String) As Boolean
        Dim objConn As New SqlClient.SqlConnection(Me.ConnString)
        Dim objComm As New SqlClient.SqlCommand
        Dim objTrans As SqlTransaction
        Dim oListPOIds As List(Of String)
        Dim objStrBuilder As New System.Text.StringBuilder
        Dim BlnResult As Boolean = True

        If Not (POOrderIds.Trim = "") Then

            Try
                objConn.Open()
                objTrans = objConn.BeginTransaction
                objComm.Connection = objConn
                objComm.Transaction = objTrans
                objComm.CommandType = CommandType.Text

                ' Blank segments are dropped, and each remaining one is trimmed and parsed, so
                ' "12, 15,,20" gives 12, 15 and 20. A non-numeric segment throws and rolls back.
                oListPOIds = ConvertStrintToList(POOrderIds, ",")

                Dim lstPOIds As New List(Of Integer)
                For Each strPOID As String In oListPOIds
                    lstPOIds.Add(Integer.Parse(strPOID.Trim()))
                Next

                Dim lstParamNames As New List(Of String)
                objComm.Parameters.Clear()
                ' One parameter per id keeps the values out of the SQL text: ids 12 and 15 produce
                ' the list "@FlowerOrderId0,@FlowerOrderId1".
                For intIndex As Integer = 0 To lstPOIds.Count - 1
                    Dim strParamName As String = "@FlowerOrderId" & intIndex.ToString()
                    objComm.Parameters.AddWithValue(strParamName, lstPOIds(intIndex))
                    lstParamNames.Add(strParamName)
                Next
                Dim strInList As String = String.Join(",", lstParamNames)

                objStrBuilder.Clear()
                objStrBuilder.Append("UPDATE tblFlowerOrders SET DateReceived = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
                objStrBuilder.AppendFormat(" WHERE FlowerOrderId IN ({0})", strInList)
                objStrBuilder.Append(" AND DateReceived IS NULL")
                objComm.CommandText = objStrBuilder.ToString()
                objComm.ExecuteNonQuery()

                objStrBuilder.Clear()
                objStrBuilder.Append("UPDATE tblFlowerOrders SET DateClosed = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
                objStrBuilder.AppendFormat(" WHERE FlowerOrderId IN ({0})", strInList)
                objComm.CommandText = objStrBuilder.ToString()
                objComm.ExecuteNonQuery()

                ' The IN-list parameters are cleared because the history inserts below are plain
                ' text statements.
                objComm.Parameters.Clear()

                For Each intPOID As Integer In lstPOIds
                    objStrBuilder.Clear()
                    objStrBuilder.Append("INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, ")
                    objStrBuilder.Append("FieldName, OldValue, NewValue, Product, LogDate) VALUES ")
                    ' Adds one history row per id, attributed to UserName.
                    objStrBuilder.AppendFormat("({0},{1},'Order Received','Opened','Received',NULL,dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()))", intPOID.ToString(), Me.FormatSQLString(UserName))
                    objComm.CommandText = objStrBuilder.ToString()
                    objComm.ExecuteNonQuery()
                Next

                objTrans.Commit()
            Catch ex As Exception
                objTrans.Rollback()
                BlnResult = False
                Throw ex
            Finally
                objConn.Close()
                objConn.Dispose()
                objComm.Dispose()
                objTrans.Dispose()
            End Try

            Return BlnResult
        End If

    End Function

#End Region

#Region "Queries"


    ''' <summary>
    ''' Returns the details of one tblFlowersInventory box, choosing the query by its BoxType: 0
    ''' joins flower order lines, 1 joins product order lines, and 2 joins harvest receptions.
    ''' BoxType is read on its own connection before the detail query runs.
    ''' </summary>
    Public Function GetFlowerInventoryBox(ByVal BoxId As Long) As DataTable
        Dim objConn As New SqlConnection(Me.ConnString)
        Dim objComm As New SqlCommand
        Dim intBoxType As Integer
        Dim strSQLString As String

        strSQLString = " SELECT BoxType FROM tblFlowersInventory WHERE BoxId = " & BoxId.ToString
        objConn.Open()
        objComm.Connection = objConn
        objComm.CommandText = strSQLString

        Try
            ' ExecuteScalar gives Nothing for an unknown BoxId, and CInt turns that into 0, so an
            ' unknown box runs the BoxType 0 query and returns an empty table. Only a failed read,
            ' such as a NULL BoxType, sets -1 and returns Nothing.
            intBoxType = CInt(objComm.ExecuteScalar())

        Catch ex As Exception
            intBoxType = -1
        Finally
            objConn.Close()
            objConn.Dispose()
            objComm.Dispose()
        End Try

        If intBoxType = -1 Then
            Return Nothing

        Else
            If intBoxType = 0 Then
                strSQLString = " SELECT tblFlowersInventory.BoxId, tblFlowerColors.Name AS Color, tblFlowerTypes.Name AS Flower, tblFlowerGrades.Name AS Grade, tblFlowers.Variety AS Variety, "
                ' POType is a constant string column that tells the caller which of the three row
                ' shapes it received; each shape has different columns.
                strSQLString &= " tblFlowerOrderLines.BoxCode, tblFlowerOrderLines.Pack, tblFlowersInventory.DumpingReasonId, tblFlowerOrders.POId AS PONumber, tblFlowerOrders.Reference, tblFlowerOrders.DueDate, tblVendors.Name AS Vendor, tblFlowerStorageZones.Name AS Zone, '0' AS POType, "
                strSQLString &= " tblFlowersInventory.DateOut, tblFlowersInventory.DateReturned, tblFlowersInventory.DateCreated, tblFlowersInventory.DumpingReasonId, tblFlowersInventory.InPhysicalInventory, "
                strSQLString &= " tblFlowerDumpingReasons.Name AS DumpingReason, tblFlowerTypes.TypeId, tblFlowerColors.ColorId, tblFlowerGrades.GradeId, tblFlowers.FlowerId AS VarietyId"
                strSQLString &= " FROM tblFlowersInventory INNER JOIN "
                strSQLString &= " tblFlowerOrderLines ON tblFlowersInventory.POLineId = tblFlowerOrderLines.POLineId INNER JOIN "
                strSQLString &= " tblFlowerColors ON tblFlowerOrderLines.ColorId = tblFlowerColors.ColorId INNER JOIN "
                strSQLString &= " tblFlowerGrades ON tblFlowerOrderLines.GradeId = tblFlowerGrades.GradeId INNER JOIN "
                strSQLString &= " tblFlowerTypes ON tblFlowerOrderLines.TypeId = tblFlowerTypes.TypeId INNER JOIN "
                strSQLString &= " tblFlowers ON tblFlowerOrderLines.VarietyId = tblFlowers.FlowerId INNER JOIN "
                strSQLString &= " tblFlowerOrders ON tblFlowerOrderLines.FlowerOrderId = tblFlowerOrders.FlowerOrderId INNER JOIN "
                strSQLString &= " tblFlowerStorageZones ON tblFlowersInventory.ZoneId = tblFlowerStorageZones.ZoneId INNER JOIN tblVendors ON "
                strSQLString &= " tblVendors.VendorId = tblFlowerOrders.VendorId LEFT OUTER JOIN "
                strSQLString &= " tblFlowerDumpingReasons ON tblFlowersInventory.DumpingReasonId = tblFlowerDumpingReasons.DumpingReasonId "
                strSQLString &= " WHERE tblFlowersInventory.BoxId = " & BoxId.ToString
            ElseIf intBoxType = 1 Then
                strSQLString = " SELECT tblFlowersInventory.BoxId, tblFlowersInventory.DumpingReasonId, tblProductOrderLines.RecipeId, tblProductOrderLines.ProductId, tblProductOrderLines.Name, tblProductOrderLines.Pack, "
                strSQLString &= " tblProductOrderLines.BoxCode, tblFlowerOrders.POId AS PONumber, tblFlowerOrders.DueDate, tblVendors.Name AS Vendor, tblFlowerOrders.Reference, tblFlowerStorageZones.Name AS Zone, '1' AS POType, "
                strSQLString &= " tblFlowersInventory.DateOut, tblFlowersInventory.DateReturned, tblFlowersInventory.DateCreated, tblFlowersInventory.DumpingReasonId, tblFlowersInventory.InPhysicalInventory, "
                strSQLString &= " tblFlowerDumpingReasons.Name AS DumpingReason"
                strSQLString &= " FROM tblFlowersInventory INNER JOIN "
                strSQLString &= " tblProductOrderLines ON tblFlowersInventory.POLineId = tblProductOrderLines.POLineId INNER JOIN "
                strSQLString &= " tblFlowerOrders ON tblProductOrderLines.FlowerOrderId = tblFlowerOrders.FlowerOrderId INNER JOIN "
                strSQLString &= " tblFlowerStorageZones ON tblFlowersInventory.ZoneId = tblFlowerStorageZones.ZoneId INNER JOIN tblVendors ON "
                strSQLString &= " tblVendors.VendorId = tblFlowerOrders.VendorId LEFT OUTER JOIN "
                strSQLString &= " tblFlowerDumpingReasons ON tblFlowersInventory.DumpingReasonId = tblFlowerDumpingReasons.DumpingReasonId "
                strSQLString &= " WHERE tblFlowersInventory.BoxId = " & BoxId.ToString
            ElseIf intBoxType = 2 Then
                strSQLString = "SELECT tblFlowersInventory.BoxId, tblFlowersInventory.DumpingReasonId, tblFlowerStorageZones.Name AS Zone, '2' AS POType, "
                strSQLString &= " tblFlowersInventory.DateOut, tblFlowersInventory.DateReturned, tblFlowersInventory.DateCreated, tblFlowersInventory.DumpingReasonId, "
                strSQLString &= " tblFlowersInventory.InPhysicalInventory, tblFlowerDumpingReasons.Name AS DumpingReason, tblFarmHarvestReceptions.FarmHarvestReceptionPackCode AS BoxSizeCode, "
                strSQLString &= " qryFlowers.FlowerType, tblFarmHarvestReceptions.ReceptionDate, qryFlowers.TypeId, tblFarmHarvestReceptions.FlowerVarietyId, "
                strSQLString &= " qryFlowers.PrimaryColorId"
                strSQLString &= " FROM tblFlowersInventory INNER JOIN"
                strSQLString &= " tblFlowerStorageZones ON tblFlowersInventory.ZoneId = tblFlowerStorageZones.ZoneId INNER JOIN"
                ' For harvest boxes, POLineId holds a FarmHarvestReceptionId rather than a
                ' purchase line id.
                strSQLString &= " tblFarmHarvestReceptions ON tblFlowersInventory.POLineId = tblFarmHarvestReceptions.FarmHarvestReceptionId INNER JOIN"
                strSQLString &= " qryFlowers ON tblFarmHarvestReceptions.FlowerVarietyId = qryFlowers.FlowerId LEFT OUTER JOIN"
                strSQLString &= " tblFlowerDumpingReasons ON tblFlowersInventory.DumpingReasonId = tblFlowerDumpingReasons.DumpingReasonId"
                strSQLString &= " WHERE tblFlowersInventory.BoxId = " & BoxId.ToString


            End If

            ' Goes through GetDataTable, not the connection closed above.
            Return GetDataTable(strSQLString)
        End If

    End Function

    ''' <summary>
    ''' Finds the oldest post-harvest box still in physical inventory that matches the scanned box's
    ''' flower type and primary color, and also its variety unless that is -1. The box must have
    ''' been received more than 16 hours before the scanned one and must not be in BoxIdsToExclude.
    ''' Returns Nothing when no such box exists. It reads TypeId, FlowerVarietyId, PrimaryColorId
    ''' and ReceptionDate, which only the BoxType 2 shape of GetFlowerInventoryBox provides.
    ''' </summary>
    Public Function GetOlderPostHarvestInventoryBoxInfo(ByVal BoxID As String, ByVal BoxIdsToExclude As List(Of String)) As DataRow
        Dim strSQLString As String
        Dim dtBoxInfo As DataTable
        Dim drBoxInfo As DataRow
        Dim dtOlderBox As DataTable
        Dim strBoxIdExclude As String


        Dim objDBSupply As New JalriNo.SupplyChain.DataAccess.DBManagerSupplyChain(Me.ConnString)
        ' The scanned identifier is first turned into a numeric BoxId by DBManagerSupplyChain.
        dtBoxInfo = Me.GetFlowerInventoryBox(objDBSupply.GetBoxIdFromIdentifier(BoxID.ToString()).Value)

        If dtBoxInfo.Rows.Count > 0 Then
            drBoxInfo = dtBoxInfo.Rows(0)
        End If

        ' Empty and non-numeric entries are dropped and the rest are joined with commas: {"101",
        ' "", "abc", "205"} becomes "101,205" once the trailing comma is removed below.
        For Each item As String In BoxIdsToExclude
            If item.ToString() <> "" Then
                If IsNumeric(item) Then
                    strBoxIdExclude = strBoxIdExclude & item.ToString & ","
                End If
            End If
        Next
        If strBoxIdExclude.Length > 0 Then
            strBoxIdExclude = strBoxIdExclude.Remove(strBoxIdExclude.Length - 1, 1)
        End If


        'Query construction to search older box in inventory
        strSQLString = " SELECT TOP 1 ReceptionDate, * FROM " &
                           " qryPostHarvestInventory " &
                            " WHERE " &
                            " TypeID = " & drBoxInfo("TypeId").ToString

        'If the flower option 'all' was selected
        If drBoxInfo("FlowerVarietyId") <> -1 Then
            strSQLString &= " AND FlowerVarietyId =" & drBoxInfo("FlowerVarietyId").ToString
        End If

        ' The cutoff is 16 hours before the scanned box's reception time, so a box received at
        ' 10:00 only matches boxes received before 18:00 the previous day. Among the matches, the
        ' one with the oldest DateCreated wins.
        strSQLString &= " AND PrimaryColorId = " & drBoxInfo("PrimaryColorId").ToString &
                        " AND InPhysicalInventory= 1 " &
                        " AND BoxID NOT IN(" & strBoxIdExclude & ") AND ReceptionDate " &
                        " < DATEADD(HOUR,-16, CAST('" & Format(drBoxInfo("ReceptionDate"), "MM/dd/yy HH:mm") & "' AS DateTime)) ORDER BY DateCreated ASC"

        dtOlderBox = Me.GetDataTable(strSQLString)

        If dtOlderBox.Rows.Count > 0 Then
            Return dtOlderBox.Rows(0)
        Else
            Return Nothing
        End If

    End Function

#End Region

#Region "Moves"

    ''' <summary>
    ''' Moves one box, with the kind of move chosen by ReasonId. -1 puts the box back in physical
    ''' inventory in ZoneId. -2 does the same as a return and also detaches it from picking and
    ''' production batches. Any other value takes it out with that dumping reason, but only if its
    ''' status is 2. The method then recalculates the production batch when ScanOrder is given and
    ''' rewrites the box's employee links, all in one transaction. Errors are rolled back and
    ''' reported only as False.
    ''' </summary>
    Public Function MoveFlowerBox(ByVal CompanyId As Int16, ByVal BoxId As String, ByVal ReasonId As Integer, ByVal ZoneId As Integer, ByVal TableCode As Integer, ByVal ScanOrder As Integer?, ByVal EmployeeName As String) As Boolean

        Dim objConn As New SqlClient.SqlConnection(Me.ConnString)
        Dim objComm As New SqlClient.SqlCommand
        Dim objTrans As SqlTransaction
        Dim strSQLString As String
        Dim blnResult As Boolean
        Dim objDBManagerSupplyChain As New JalriNo.SupplyChain.DataAccess.DBManagerSupplyChain(Me.ConnString)
        Dim IntBoxID As Integer?

        Try
            objConn.Open()
            objTrans = objConn.BeginTransaction
            objComm.Connection = objConn
            objComm.CommandType = CommandType.Text
            objComm.Transaction = objTrans
            objComm.CommandTimeout = 900
            ' The scanned identifier becomes the numeric BoxId used in every statement. If it does
            ' not resolve, the nullable prints as an empty string, the SQL is invalid, and the
            ' call ends with False.
            IntBoxID = objDBManagerSupplyChain.GetBoxIdFromIdentifier(BoxId.ToString)

            ' -1 restores the box to the given zone and clears the dumping reason, customer group
            ' and out date, but keeps its picking and batch links.
            If ReasonId = -1 Then
                strSQLString = "UPDATE tblFlowersInventory SET"
                strSQLString &= " InPhysicalInventory = 1"
                strSQLString &= ", DumpingReasonId = NULL"
                strSQLString &= ", CustomerGroupId = NULL"
                strSQLString &= ", DateOut = NULL"
                strSQLString &= ", ZoneId = " & ZoneId.ToString
                strSQLString &= " WHERE BoxId = " & IntBoxID.ToString
                strSQLString &= " AND CompanyId = " & CompanyId.ToString

            ElseIf ReasonId = -2 Then
                ' -2 is a full return. Besides what -1 clears, it stamps DateReturned and clears
                ' the picking-order link and its date, the production batch and MoveBoxesBy.
                strSQLString = "UPDATE tblFlowersInventory SET"
                strSQLString &= " InPhysicalInventory = 1"
                strSQLString &= ", DumpingReasonId = NULL"
                strSQLString &= ", CustomerGroupId = NULL"
                strSQLString &= ", DateOut = NULL"
                strSQLString &= ", DateReturned = GetDate() "
                strSQLString &= ", InventoryPickingOrderLineBoxesPickedId = NULL"
                strSQLString &= ", DateAssignedToPickingOrder = NULL"
                strSQLString &= ", ProductionPlanningOrderBatchId = NULL"
                strSQLString &= ", ZoneId = " & ZoneId.ToString
                strSQLString &= ", MoveBoxesBy = NULL"
                strSQLString &= " WHERE BoxId = " & IntBoxID.ToString
                strSQLString &= " AND CompanyId = " & CompanyId.ToString

            Else
                ' Any other ReasonId takes the box out of physical inventory. InPhysicalInventory
                ' becomes NULL, the reason is stored as DumpingReasonId, DateOut comes from the
                ' application server clock, and the batch is set to ScanOrder or NULL.
                strSQLString = "UPDATE tblFlowersInventory SET"
                strSQLString &= " InPhysicalInventory = NULL"
                strSQLString &= ", DumpingReasonId = " & ReasonId.ToString
                strSQLString &= ", CustomerGroupId = NULL"
                strSQLString &= ", DateOut = '" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture) & "'"
                strSQLString &= ", ProductionPlanningOrderBatchId = " & IIf(Not ScanOrder.HasValue, "Null", ScanOrder.ToString()) & ""

                ' TableCode is passed as a string and converted back to Integer for the parameter.
                ' An empty result means no active employee has that code.
                Dim EmployeeFullName As String = GetEmployeeByTableCode(TableCode.ToString())

                If EmployeeFullName = "" Then
                    strSQLString &= ", MoveBoxesBy = NULL"
                Else
                    strSQLString &= ", MoveBoxesBy = '" & EmployeeFullName.Trim() & "'"
                End If

                strSQLString &= " WHERE BoxId = " & IntBoxID.ToString
                strSQLString &= " AND CompanyId = " & CompanyId.ToString
                strSQLString &= " AND StatusId = 2 "    'Only update in production if it was previously approved
            End If

            objComm.CommandText = strSQLString
            ' Zero affected rows gives False, which happens for an unknown box, or for a status
            ' other than 2 in the out case. The remaining statements still run, and the
            ' transaction still commits.
            If objComm.ExecuteNonQuery() = 0 Then
                blnResult = False
            Else
                blnResult = True

            End If

            ' The batch procedure runs whenever a ScanOrder is given, whatever the ReasonId.
            If ScanOrder.HasValue Then
                objComm.CommandText = "tblProductionPlanningOrdersBatch_UpdateCalculatedColumns"
                objComm.CommandType = CommandType.StoredProcedure
                objComm.Parameters.Clear()
                objComm.Parameters.Add("@ProductionPlanningOrderBatchId", ScanOrder)
                objComm.ExecuteNonQuery()
            End If

            ' Employee rows are recorded only for an out move with a real table code. Returns,
            ' re-entries and a TableCode of -1 remove the box's employee rows instead.
            If ReasonId >= 0 AndAlso Not (TableCode = -1) Then
                strSQLString = "INSERT INTO tblFlowersInventoryEmployees (BoxId, EmployeeId, EmployeeRoleTypeId, EmployeeFullName, DateCreated, EmployeeRoleCode)"
                strSQLString &= " SELECT tblFlowersInventory.BoxId, tblEmployeesRoles.EmployeeId, tblEmployeesRoles.EmployeeRoleTypeId,RTRIM(tblEmployees.FirstName) + ' ' + RTRIM(tblEmployees.LastName) as EmployeeFullName, getDate() as DateCreated, tblEmployeesRoles.Code"
                ' Because the join condition only tests the role code, the box row pairs with
                ' every role whose Code equals TableCode, giving one inserted row per such role.
                ' When no role matches, a single row with empty employee columns is inserted.
                strSQLString &= " FROM tblEmployees INNER JOIN tblEmployeesRoles ON tblEmployees.EmployeeId = tblEmployeesRoles.EmployeeId FULL OUTER JOIN tblFlowersInventory ON tblEmployeesRoles.Code = " + TableCode.ToString()
                strSQLString &= " WHERE (tblFlowersInventory.BoxId IN (" + IntBoxID.ToString + "))"
            Else
                strSQLString = "DELETE FROM tblFlowersInventoryEmployees"
                strSQLString &= " WHERE BoxId = " + IntBoxID.ToString

            End If

            objComm.CommandText = strSQLString
            objComm.ExecuteNonQuery()

            objTrans.Commit()

        Catch ex As Exception
            ' The exception is not rethrown, so callers only see False.
            objTrans.Rollback()
            blnResult = False
        Finally
            objConn.Close()
            objTrans.Dispose()
            objComm.Dispose()
            objConn.Dispose()
        End Try

        Return blnResult

    End Function

#End Region

#End Region

#End Region

#Region "Boxes Inventory"


#Region "Receiving by OrderItem (Only inventory Item ID)"

    ''' <summary>
    ''' Splits StringValue on charSplit and keeps the segments that are not blank, without trimming
    ''' them, so "12, 15,," gives "12" and " 15". Returns Nothing instead of an empty list when no
    ''' segment remains.
    ''' </summary>
    Private Function ConvertStrintToList(ByVal StringValue As String, ByVal charSplit As String) As List(Of String)
        Dim aMessages As String() = StringValue.Split(charSplit)
        Dim oResult As List(Of String)

        If (aMessages.Length > 0) Then
            oResult = New List(Of String)()
            For Each strMessage As String In aMessages
                If (strMessage.Trim <> "") Then
                    oResult.Add(strMessage)
                End If
            Next

        End If

        If oResult.Count > 0 Then
            Return oResult
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Receives scanned boxes by identifier, with one transaction per identifier on a single
    ''' connection. For each identifier it finds the newest purchase-order inventory item, bumps the
    ''' line's counters and inserts a tblFlowersInventory row with the next box id. The row's status
    ''' comes from inspection or settings. The method then saves that id back to settings and runs
    ''' the zone-based received-date procedure. Returns one success message per identifier; a
    ''' failure rolls back only the current identifier, keeps the earlier commits, and throws.
    ''' </summary>
    Public Function ReceiveFlowerInventory(ByVal Identifiers As String(), ByVal CompanyId As Integer, ByVal ApprovedBy As String, ByVal ZoneId As Integer) As List(Of Object)
        SyncLock messagesLock
            'Initialize variables
            Dim objStrBuilder As New StringBuilder
            Dim objConn As New SqlClient.SqlConnection(Me.ConnString)
            Dim objComm As New SqlClient.SqlCommand
            Dim trans As SqlTransaction
            Dim objDBSettings As New DBManagerSettings(Me.ConnString)
            Dim oMultiValue As New MultiValue(Of String)
            Dim objDBManagerSupplyChain As New JalriNo.SupplyChain.DataAccess.DBManagerSupplyChain(Me.ConnString)
            Dim objDBManagerQuality As New DBManagerQuality(Me.ConnString)
            Dim dtPOItems As New DataTable
            Dim oListMessages As New List(Of Object)
            Dim blnResult As Boolean = False
            Dim TableName As String

            Try

                Dim intFlowersInventoryBoxId As Integer
                Dim intFlowersInventoryLeftOverBoxId As Integer
                Dim intDefaultStatusId As Integer
                Dim blnIsFlowerPOLineInspection As Boolean = False
                Dim intBoxCounter As Integer = 1
                Dim strInventoryItem As String = String.Empty
                Dim oInventorySettings As DataRow
                Dim oPOLineMessage As MultiValue(Of String)


                objConn.Open()

                For Each sIdentifier As String In Identifiers

                    strInventoryItem = String.Empty
                    oPOLineMessage = New MultiValue(Of String)
                    ' Read outside the transaction. An identifier without a purchase-order link
                    ' gives an empty table, and the Rows(0) access below then throws, rolling back
                    ' that identifier.
                    dtPOItems = GetPruchaseOrderInventoryItemsByIdentifier(sIdentifier)

                    trans = objConn.BeginTransaction
                    objComm.Connection = objConn
                    objComm.Transaction = trans
                    objComm.CommandType = CommandType.Text

                    ' Settings are read inside each identifier's transaction, and the counter is
                    ' written back before it commits, so each identifier starts from the value the
                    ' previous one stored.
                    oInventorySettings = objDBSettings.GetInventorySettings(objComm)

                    intFlowersInventoryBoxId = Integer.Parse(oInventorySettings("FlowersInventoryBoxId"))

                    intFlowersInventoryBoxId = intFlowersInventoryBoxId + 1

                    ' As in LoadBoxesInFlowersInventoryByFlowerPurchaseOrder, the box id is never
                    ' below the next leftover id for the company.
                    intFlowersInventoryLeftOverBoxId = GetNextID("tblFlowersInventoryLeftOver", "BoxId", "CompanyId", CStr(CompanyId), objComm)

                    If intFlowersInventoryBoxId < intFlowersInventoryLeftOverBoxId Then
                        intFlowersInventoryBoxId = intFlowersInventoryLeftOverBoxId
                    End If

                    If CInt(dtPOItems.Rows(0)("POTypeId")) = 0 Then  'Flower Order

                        ' The builder is empty here, because it is cleared after the procedure
                        ' call at the end of each identifier.
                        objStrBuilder.Append("UPDATE tblFlowerOrderLines SET")

                    Else
                        objStrBuilder.Append("UPDATE tblProductOrderLines SET")
                    End If

                    objStrBuilder.AppendFormat(" DateLabelsPrinted = '{0}'", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture))
                    objStrBuilder.Append(", LabelsPrinted = LabelsPrinted + 1")
                    ' intBoxCounter stays 1, so each identifier adds one received box and removes
                    ' one box in transit.
                    objStrBuilder.AppendFormat(", BoxesReceived = BoxesReceived + {0}", intBoxCounter.ToString)
                    objStrBuilder.AppendFormat(", BoxesInTransit = BoxesInTransit - {0}", intBoxCounter.ToString)
                    objStrBuilder.AppendFormat(" WHERE POLineId = {0}", dtPOItems.Rows(0)("POLineId").ToString)
                    objComm.CommandText = objStrBuilder.ToString()
                    objComm.ExecuteNonQuery()

                    intDefaultStatusId = Integer.Parse(oInventorySettings("DefaultStatusId"))

                    ' IsPOLineInspected runs on the same command and transaction.
                    blnIsFlowerPOLineInspection = objDBManagerQuality.IsPOLineInspected(dtPOItems.Rows(0)("POTypeId"), dtPOItems.Rows(0)("POLineId"), objComm)

                    objStrBuilder.Clear()
                    objStrBuilder.Append("INSERT INTO tblFlowersInventory ")
                    objStrBuilder.Append("(BoxId, CompanyId, POLineId, BoxType, InPhysicalInventory, Pack, ZoneId, StatusId, DateApproved, ApprovedBy, InventoryItemId) VALUES ")

                    If (blnIsFlowerPOLineInspection) Then
                        'If the PO Line is inspected then the box status is 2 (Approved)
                        objStrBuilder.AppendFormat("({0},{1},{2},{3},1,{4},{5},2, GETDATE(),'{6}','{7}')", intFlowersInventoryBoxId.ToString, CompanyId.ToString, dtPOItems.Rows(0)("POLineId").ToString, dtPOItems.Rows(0)("POTypeId").ToString, dtPOItems.Rows(0)("Pack").ToString, ZoneId.ToString, Replace(ApprovedBy, "'", "''"), dtPOItems.Rows(0)("InventoryItemId").ToString())
                    Else
                        'If the PO Line is not inspected then the box status take the default value to enter to inventory
                        If intDefaultStatusId = 1 Then
                            objStrBuilder.AppendFormat("({0},{1},{2},{3},1,{4},{5},{6},NULL,NULL,'{7}')", intFlowersInventoryBoxId.ToString, CompanyId.ToString, dtPOItems.Rows(0)("POLineId").ToString, dtPOItems.Rows(0)("POTypeId").ToString, dtPOItems.Rows(0)("Pack").ToString, ZoneId.ToString, intDefaultStatusId.ToString, dtPOItems.Rows(0)("InventoryItemId").ToString())
                        ElseIf intDefaultStatusId = 2 Then
                            objStrBuilder.AppendFormat("({0},{1},{2},{3},1,{4},{5},{6},GETDATE(),'{7}','{8}')", intFlowersInventoryBoxId.ToString, CompanyId.ToString, dtPOItems.Rows(0)("POLineId").ToString, dtPOItems.Rows(0)("POTypeId").ToString, dtPOItems.Rows(0)("Pack").ToString, ZoneId.ToString, intDefaultStatusId.ToString, Replace(ApprovedBy, "'", "''"), dtPOItems.Rows(0)("InventoryItemId").ToString())
                        End If
                    End If

                    objComm.CommandText = objStrBuilder.ToString()
                    objComm.ExecuteNonQuery()

                    objStrBuilder.Clear()
                    ' Stores the id just used. No step back is needed, because the counter was not
                    ' advanced after the insert.
                    objStrBuilder.AppendFormat("UPDATE [Settings.Inventory] SET FlowersInventoryBoxId = {0} WHERE Id = 0", intFlowersInventoryBoxId.ToString)

                    objComm.CommandText = objStrBuilder.ToString()
                    objComm.ExecuteNonQuery()

                    If dtPOItems.Rows(0)("POTypeId") = 0 Then
                        'Flower PO
                        TableName = "qryFlowerOrderLines"
                    ElseIf dtPOItems.Rows(0)("POTypeId") = 1 Then
                        'Product PO
                        TableName = "qryProductOrderLines"
                    End If

                    objStrBuilder.Clear()

                    ' The command type is saved and restored around the stored procedure call, and
                    ' the parameters are cleared afterwards, so the next identifier's text
                    ' statements run cleanly.
                    Dim oCommandType As CommandType = objComm.CommandType
                    Dim dRow As DataRow = dtPOItems.Rows(0)

                    objComm.CommandType = CommandType.StoredProcedure
                    objComm.CommandText = "UpdateDateReceivedInPOBasedOnStorageZone"
                    objComm.Parameters.Add("@ZoneId", ZoneId)
                    objComm.Parameters.Add("@POTypeId", dRow("POTypeId"))
                    objComm.Parameters.Add("@POLineId", dRow("POLineId"))
                    objComm.Parameters.Add("@User", ApprovedBy)
                    objComm.ExecuteNonQuery()
                    objComm.Parameters.Clear()

                    objComm.CommandType = oCommandType

                    ' The message is built before the commit, but it is added to the list only
                    ' after the commit succeeds. An empty Message marks success.
                    oPOLineMessage.Entity = "BoxInventory"
                    oPOLineMessage.Values.Add("Message", "")
                    oPOLineMessage.Values.Add("POLineId", CInt(dtPOItems.Rows(0)("POLineId")))
                    oPOLineMessage.Values.Add("Identifier", sIdentifier)

                    trans.Commit()
                    oListMessages.Add(oPOLineMessage)
                Next

            Catch ex As Exception
                trans.Rollback()
                ' On failure the caller receives the exception, and the messages for identifiers
                ' that did commit are discarded.
                oListMessages = Nothing
                Throw ex
            Finally
                objConn.Close()
                objConn.Dispose()
                objComm.Dispose()
                trans.Dispose()
            End Try

            Return oListMessages
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns at most one row: the newest tblInventoryItems row with the identifier, joined to its
    ''' purchase-order link, along with the item's Identifier and Pack. An identifier without a link
    ''' yields an empty table.
    ''' </summary>
    Public Function GetPruchaseOrderInventoryItemsByIdentifier(ByVal Identifier As String) As DataTable
        Dim strSQLString As String

        strSQLString = " SELECT TOP 1 tblPurchaseOrderInventoryItems.*, tblInventoryItems.Identifier, tblInventoryItems.Pack"
        strSQLString &= " FROM  tblPurchaseOrderInventoryItems INNER JOIN"
        strSQLString &= "  tblInventoryItems ON tblPurchaseOrderInventoryItems.InventoryItemId = tblInventoryItems.InventoryItemId "

        strSQLString &= " WHERE tblInventoryItems.Identifier = " & Me.FormatSQLString(Identifier)
        strSQLString &= " ORDER BY tblInventoryItems.DateCreated DESC"

        Return Me.GetDataTable(strSQLString)
    End Function

    ''' <summary>
    ''' True when a tblFlowersInventory row exists for both the purchase line and the inventory
    ''' item. A failure of the query is ignored and reported as False.
    ''' </summary>
    Protected Function BoxExistInInventory(ByVal POLineId As Integer, ByVal InventoryItem As String, ByRef Command As SqlCommand) As Boolean
        Dim strSqlString As String
        Dim intResult As Integer = 0

        Try

            strSqlString = " SELECT COUNT(*) FROM tblFlowersInventory WHERE POLineId = " & POLineId.ToString()
            strSqlString &= " And InventoryItemId = " & Me.FormatSQLString(InventoryItem)

            Command.CommandText = strSqlString
            intResult = Command.ExecuteScalar()
        Catch ex As Exception

        End Try


        If intResult = 0 Then
            Return False
        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' Removes a box identifier that has not yet been received from a vendor's purchase lines, in
    ''' one transaction. It takes the newest inventory item with the identifier and runs a series of
    ''' checks. The item must have a purchase-order link whose order belongs to the vendor, and no
    ''' tblFlowersInventory row may hold it. When POLineIds is not empty, the link's line must be in
    ''' that list. If all checks pass, the method deletes the link and the item and lowers the
    ''' line's in-transit count by one. Any failed check throws and rolls back.
    ''' </summary>
    Public Function DeletePurchaseInventoryItemsByIdentifier(ByVal Vendor As JalriNo.BusinessEntities.Vendor, ByVal Identifier As String, ByVal POLineIds As List(Of Integer)) As Boolean
        Dim objConn As New SqlClient.SqlConnection(Me.ConnString)
        Dim objCommand As New SqlClient.SqlCommand
        Dim objTrans As SqlTransaction
        Dim strSQLString As String
        Dim objScalar As Object
        Dim blnResult As Boolean

        Try
            objConn.Open()
            objTrans = objConn.BeginTransaction

            objCommand.Connection = objConn
            objCommand.CommandType = CommandType.Text
            objCommand.Transaction = objTrans

            strSQLString = " Select TOP 1" &
                            " ISNULL(InventoryItemId,'') FROM tblInventoryItems "
            strSQLString &= " WHERE Identifier = " & Me.FormatSQLString(Identifier)
            strSQLString &= " ORDER BY datecreated DESC"

            objCommand.CommandText = strSQLString
            objScalar = objCommand.ExecuteScalar()

            ' No row gives Nothing, while a row with a NULL id gives the empty string through
            ' ISNULL.
            If objScalar Is Nothing Then
                Throw New System.Exception("Box: '" & Identifier.ToString & "' not exist")
            End If

            Dim dtItemPurchaseOrders As New DataTable

            strSQLString = " SELECT * FROM tblPurchaseOrderInventoryItems WHERE InventoryItemId = " & Me.FormatSQLString(objScalar.ToString())
            dtItemPurchaseOrders = Me.GetDataTable(strSQLString, objCommand)

            If dtItemPurchaseOrders.Rows.Count = 0 Then
                Throw New System.Exception("Box: '" & Identifier.ToString & "' not exist")
            End If

            Dim intReceivedVendorId As Integer
            ' Only the item's first purchase-order link is checked.
            Dim intPOLineId As Integer = dtItemPurchaseOrders.Rows(0).Item("POLineId")
            'Validate if the item was received from the vendor that is selected
            Dim intPOType As Integer = dtItemPurchaseOrders.Rows(0).Item("POTypeId")

            ' Flower lines and product lines both belong to orders in tblFlowerOrders, so only the
            ' line table differs between the two queries.
            If (intPOType = POTypes.Flowers) Then
                'Set the query for flowers 
                strSQLString = " SELECT VendorId FROM tblFlowerOrders INNER JOIN tblFlowerOrderLines ON " &
                                " tblFlowerOrders.FlowerOrderId = tblFlowerOrderLines.FlowerOrderId" &
                                " WHERE POLineId = " & intPOLineId.ToString()
            Else
                'Set the query for products
                strSQLString = " SELECT VendorId FROM tblFlowerOrders INNER JOIN tblProductOrderLines ON " &
                               " tblFlowerOrders.FlowerOrderId = tblProductOrderLines.FlowerOrderId" &
                               " WHERE POLineId = " & intPOLineId.ToString()
            End If

            objCommand.CommandText = strSQLString
            intReceivedVendorId = objCommand.ExecuteScalar()

            If intReceivedVendorId <> Vendor.Id Then
                Throw New System.Exception("Box: '" & Identifier.ToString & "' does not belong to vendor '" & Vendor.Name.ToString & "'")
            End If

            'validate already exists in inventory
            strSQLString = " SELECT COUNT(*) FROM tblFlowersInventory WHERE InventoryItemId = " & Me.FormatSQLString(objScalar.ToString())
            objCommand.CommandText = strSQLString
            Dim intCount As Integer = objCommand.ExecuteScalar()

            If intCount > 0 Then
                Throw New System.Exception("Box: '" & Identifier.ToString & "' was already received in inventory")
            End If

            'Validate the box identifier belongs to POLine selected
            If POLineIds.Count > 0 Then
                If Not POLineIds.Contains(intPOLineId) Then
                    Throw New System.Exception("Box: '" & Identifier.ToString & "' doest not belong to PO(s) selected")
                End If
            End If

            'Delete record in table
            strSQLString = " DELETE FROM tblPurchaseOrderInventoryItems WHERE InventoryItemId = " & Me.FormatSQLString(objScalar.ToString())
            objCommand.CommandText = strSQLString
            objCommand.ExecuteNonQuery()

            ' The link is deleted before the item it points to.
            strSQLString = " DELETE FROM tblInventoryItems WHERE InventoryItemId = " & Me.FormatSQLString(objScalar.ToString())
            objCommand.CommandText = strSQLString
            objCommand.ExecuteNonQuery()

            'Update inTransit column
            If intPOType = POTypes.Flowers Then
                'Set the query for flowers 
                strSQLString = " UPDATE tblFlowerOrderLines SET  "
                strSQLString &= " BoxesInTransit = BoxesInTransit - 1"
                strSQLString &= " WHERE POLineId = " & intPOLineId.ToString()
                objCommand.CommandText = strSQLString
                objCommand.ExecuteNonQuery()
            Else
                'Set the query for products
                strSQLString = " UPDATE tblProductOrderLines SET  "
                strSQLString &= " BoxesInTransit = BoxesInTransit - 1"
                strSQLString &= " WHERE POLineId = " & intPOLineId.ToString()
                objCommand.CommandText = strSQLString
                objCommand.ExecuteNonQuery()
            End If


            blnResult = True

            objTrans.Commit()

        Catch ex As Exception
            blnResult = False
            objTrans.Rollback()
            Throw ex
        Finally
            objConn.Close()
            objConn.Dispose()
            objCommand.Dispose()
        End Try

        Return blnResult

    End Function
#End Region


    ''' <summary>
    ''' Full name of the active employee whose role code equals TableCode, taking the role with the
    ''' highest EmployeeRoleTypeId when several match. Any failure, including no match, gives an
    ''' empty string.
    ''' </summary>
    Private Function GetEmployeeByTableCode(ByVal TableCode As Integer) As String
        Dim strResult As String

        Dim strSQLString As String = "SELECT TOP 1 tblEmployees.FullName "
        strSQLString &= "FROM tblEmployeesRoles INNER JOIN "
        strSQLString &= "tblEmployees ON tblEmployeesRoles.EmployeeId = tblEmployees.EmployeeId "
        strSQLString &= "WHERE tblEmployeesRoles.Code = " & TableCode.ToString() & " AND IsActive = 1 "
        strSQLString &= "ORDER BY tblEmployeesRoles.EmployeeRoleTypeId DESC  "

        Try
            strResult = Me.GetScalar(strSQLString).ToString()

        Catch ex As Exception
            strResult = ""

        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' set the structure of a datatable
    ''' </summary>
    ''' <param name="dtFlowersInventory"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function GetFlowersInventoryDataTableStructure(ByVal dtFlowersInventory As DataTable) As DataTable
        'Create new table to store the Boxes to be received 
        Dim dtColumn As New DataColumn()

        'Column Id
        dtColumn.ColumnName = "Id"
        ' Builds the column layout of the box table sent to SaveFlowersInventory: Id, BoxId,
        ' Boxes, POLineId, InventoryItemId, CompanyId, Pack, ZoneId, StatusId and ApprovedBy. All
        ' columns are nullable; InventoryItemId and ApprovedBy are strings and the rest are Int32.
        ' The passed table is modified in place and returned, and reordering its columns changes
        ' what the procedure receives.
        dtColumn.DataType = System.Type.GetType("System.Int32")
        dtColumn.AllowDBNull = True
        dtColumn.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dtColumn)

        'Column BoxId
        dtColumn = New DataColumn()
        dtColumn.ColumnName = "BoxId"
        dtColumn.DataType = System.Type.GetType("System.Int32")
        dtColumn.AllowDBNull = True
        dtColumn.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dtColumn)

        'Column boxes
        dtColumn = New DataColumn()
        dtColumn.ColumnName = "Boxes"
        dtColumn.DataType = System.Type.GetType("System.Int32")
        dtColumn.AllowDBNull = True
        dtColumn.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dtColumn)

        'Column POLineId
        dtColumn = New DataColumn()
        dtColumn.ColumnName = "POLineId"
        dtColumn.DataType = System.Type.GetType("System.Int32")
        dtColumn.AllowDBNull = True
        dtColumn.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dtColumn)

        'Column InventoryItemId
        dtColumn = New DataColumn()
        dtColumn.ColumnName = "InventoryItemId"
        dtColumn.DataType = System.Type.GetType("System.String")
        dtColumn.AllowDBNull = True
        dtColumn.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dtColumn)

        'Column CompanyId
        dtColumn = New DataColumn()
        dtColumn.ColumnName = "CompanyId"
        dtColumn.DataType = System.Type.GetType("System.Int32")
        dtColumn.AllowDBNull = True
        dtColumn.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dtColumn)

        'Column Pack
        dtColumn = New DataColumn()
        dtColumn.ColumnName = "Pack"
        dtColumn.DataType = System.Type.GetType("System.Int32")
        dtColumn.AllowDBNull = True
        dtColumn.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dtColumn)

        'Column ZoneId
        dtColumn = New DataColumn()
        dtColumn.ColumnName = "ZoneId"
        dtColumn.DataType = System.Type.GetType("System.Int32")
        dtColumn.AllowDBNull = True
        dtColumn.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dtColumn)

        'Column StatusId
        dtColumn = New DataColumn()
        dtColumn.ColumnName = "StatusId"
        dtColumn.DataType = System.Type.GetType("System.Int32")
        dtColumn.AllowDBNull = True
        dtColumn.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dtColumn)

        'Column ApprovedBy
        dtColumn = New DataColumn()
        dtColumn.ColumnName = "ApprovedBy"
        dtColumn.DataType = System.Type.GetType("System.String")
        dtColumn.AllowDBNull = True
        dtColumn.DefaultValue = Nothing
        dtFlowersInventory.Columns.Add(dtColumn)

        Return dtFlowersInventory
    End Function

    ''' <summary>
    ''' Create and load all the boxes for the flower order, receiving all of them
    ''' </summary>
    ''' <param name="FlowerOrderId"></param>
    ''' <param name="ZoneId"></param>
    ''' <param name="CompanyId"></param>
    ''' <param name="ApprovedBy"></param>
    ''' <param name="Command"></param>
    ''' <remarks></remarks>
    Public Sub LoadAndSaveFlowersInventoryByPurchaseOrder(ByVal FlowerOrderId As Integer, ByVal ZoneId As Integer, ByVal CompanyId As Integer, ByVal ApprovedBy As String, ByRef Command As SqlCommand)
        ' Runs the LoadAndSaveFlowersInventoryByPurchaseOrder procedure with the order, company,
        ' zone and approver, on the caller's command and transaction. Afterwards the parameters
        ' and text are cleared, but CommandType stays StoredProcedure, so a caller that sends text
        ' next must reset it.
        Command.CommandType = CommandType.StoredProcedure
        Command.CommandText = "LoadAndSaveFlowersInventoryByPurchaseOrder"
        Command.Parameters.AddWithValue("@FlowerOrderId", FlowerOrderId)
        Command.Parameters.AddWithValue("@CompanyId", CompanyId)
        Command.Parameters.AddWithValue("@ZoneId", ZoneId)
        Command.Parameters.AddWithValue("@ApprovedBy", ApprovedBy)
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()
        Command.CommandText = ""
    End Sub

    ''' <summary>
    ''' Create and load all the boxes for the product order that come associated with
    ''' a flower shipment, receiving all of them
    ''' </summary>
    ''' <param name="FlowerOrderId"></param>
    ''' <param name="ZoneId"></param>
    ''' <param name="CompanyId"></param>
    ''' <param name="ApprovedBy"></param>
    ''' <param name="Command"></param>
    ''' <remarks></remarks>
    Public Sub LoadAndSaveFlowersInventoryByProductPurchaseOrder(ByVal FlowerOrderId As Integer, ByVal ZoneId As Integer, ByVal CompanyId As Integer, ByVal ApprovedBy As String, ByRef Command As SqlCommand)
        ' Same pattern as LoadAndSaveFlowersInventoryByPurchaseOrder, using the product-order
        ' procedure. CommandType is likewise left as StoredProcedure.
        Command.CommandType = CommandType.StoredProcedure
        Command.CommandText = "LoadAndSaveFlowersInventoryByProductPurchaseOrder"
        Command.Parameters.AddWithValue("@FlowerOrderId", FlowerOrderId)
        Command.Parameters.AddWithValue("@CompanyId", CompanyId)
        Command.Parameters.AddWithValue("@ZoneId", ZoneId)
        Command.Parameters.AddWithValue("@ApprovedBy", ApprovedBy)
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()
        Command.CommandText = ""
    End Sub

    ''' <summary>
    ''' Creates an advice document for a customer and returns its id, taken as the customer's
    ''' highest document id within the same transaction. The id comes back through ExecuteScalar's
    ''' implicit conversion to Integer.
    ''' </summary>
    Public Function InsertInventoryAvailabilityAdviceDocument(ByVal CustomerId As Integer) As Integer
        Dim objConn As New SqlClient.SqlConnection(Me.ConnString)
        Dim objComm As New SqlClient.SqlCommand
        Dim trans As SqlTransaction
        Dim strSQLString As String
        Dim intIdentifier As Integer

        Try
            objConn.Open()
            trans = objConn.BeginTransaction
            objComm.Connection = objConn
            objComm.Transaction = trans
            objComm.CommandType = CommandType.Text

            strSQLString = "INSERT INTO tblInventoryAvailabilityAdviceDocuments (CustomerId, "
            strSQLString &= "DateCreated) VALUES ("
            strSQLString &= CustomerId.ToString & ","
            strSQLString &= "GETDATE()"
            strSQLString &= ")"

            objComm.CommandText = strSQLString
            objComm.ExecuteNonQuery()

            strSQLString = ""
            strSQLString = " SELECT MAX(InventoryAvailabilityAdviceDocumentId) FROM tblInventoryAvailabilityAdviceDocuments WHERE CustomerId = " & CustomerId.ToString
            objComm.CommandText = strSQLString
            intIdentifier = objComm.ExecuteScalar()

            trans.Commit()

        Catch ex As Exception
            intIdentifier = -1
            trans.Rollback()
            Throw ex
        Finally
            objConn.Close()
            objConn.Dispose()
            objComm.Dispose()
            trans.Dispose()
        End Try

        Return intIdentifier

    End Function


    ''' <summary>
    ''' Writes one tblImportedFlowersInventory row for each external reception id in each line's
    ''' LinesIds, on the caller's command. Every row gets the same orderId, lineId and
    ''' receptionDate, with receptionDate formatted by String.Format's default conversion for the
    ''' current culture.
    ''' </summary>
    Public Sub LoadBoxesInImportedFlowersInventory(ByVal orderLineImported As List(Of FlowerPurchaseOrderLineImported), ByVal globalCompanyId As Integer, ByVal orderId As Integer, ByVal lineId As Integer, ByVal receptionDate As DateTime, ByVal command As SqlCommand)
        Dim strSQLString As String
        Try
            For Each line As FlowerPurchaseOrderLineImported In orderLineImported
                For Each id As Integer In line.LinesIds
                    strSQLString = String.Format("INSERT INTO [dbo].[tblImportedFlowersInventory] 
                        ([ExternalFarmHarvestReceptionId], [GlobalCompanyId] ,[FlowerOrderId] ,[POLineId], [ReceptionDate])
                        VALUES ({0} ,{1} ,{2} ,{3}, '{4}' )", id, globalCompanyId, orderId, lineId, receptionDate)
                    command.CommandText = strSQLString
                    command.ExecuteNonQuery()
                Next
            Next

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Receives imported boxes for one flower line in its own transaction and first raises
    ''' BoxesReceived. For each box it inserts a tblFlowersInventory row, creates an inventory item
    ''' with a new identifier, links the item to the line and writes the item id back onto the box.
    ''' Finally it stores the last box id and identifier counter in [Settings.Inventory].
    ''' </summary>
    Public Sub LoadBoxesImportedInFlowersInventory(ByVal CompanyId As Int16, ByVal POLineId As Integer, ByVal Boxes As Integer, ByVal BoxType As Integer, _
                                                   ByVal Pack As Integer, ByVal ZoneId As Integer, ByVal ApprovedBy As String)

        Dim objConn As New SqlClient.SqlConnection(Me.ConnString)
        Dim objComm As New SqlClient.SqlCommand
        Dim trans As SqlTransaction
        Dim strSQLString As String
        Dim objDBSettings As New DBManagerSettings(Me.ConnString)
        Dim objDBManagerSupplyChain As New JalriNo.SupplyChain.DataAccess.DBManagerSupplyChain(Me.ConnString)
        Dim objDBManagerProcurement As New DBManagerProcurement(Me.ConnString)
        Dim intFlowersInventoryBoxId As Integer
        Dim blnIsFlowerPOLineInspection As Boolean = False
        Dim drSettings As DataRow
        Dim intDefaultStatusId As Integer

        objConn.Open()
        trans = objConn.BeginTransaction
        objComm.Connection = objConn
        objComm.CommandType = CommandType.Text
        objComm.Transaction = trans
        objComm.CommandTimeout = 900

        Try
            ' Settings are read with no command, outside this transaction.
            drSettings = objDBSettings.GetInventorySettings(Nothing)
            ' Unlike the other receivers, the next box id here is just the settings counter plus
            ' one, with no check against tblFlowersInventoryLeftOver.
            intFlowersInventoryBoxId = Integer.Parse(drSettings("FlowersInventoryBoxId"))
            intFlowersInventoryBoxId = intFlowersInventoryBoxId + 1

            strSQLString = "UPDATE tblFlowerOrderLines SET"
            strSQLString &= " BoxesReceived = BoxesReceived + " & Boxes.ToString
            strSQLString &= " WHERE POLineId = " & POLineId.ToString

            objComm.CommandText = strSQLString
            objComm.ExecuteNonQuery()

            Dim strBoxIdentifier As String, iBoxIdentifierCounter As Long = drSettings("BoxIdentifierCounter")
            Dim strBoxIdentifierFormat As String = drSettings("BoxIdentifierFormat").ToString
            Dim iBoxIdentifierMaxValue As Long = drSettings("BoxIdentifierMaxValue")
            Dim intBoxCount As Integer

            ' The identifier counter is advanced before the loop, so the first box uses the stored
            ' value plus one.
            iBoxIdentifierCounter += 1
            intDefaultStatusId = Integer.Parse(drSettings("DefaultStatusId"))

            For intBoxCount = 1 To Boxes
                strBoxIdentifier = ""

                strSQLString = "INSERT INTO tblFlowersInventory "
                strSQLString &= "(BoxId, CompanyId, POLineId, BoxType, InPhysicalInventory, Pack, ZoneId, StatusId, DateApproved, ApprovedBy) VALUES "

                If blnIsFlowerPOLineInspection Then
                    strSQLString &= "(" & intFlowersInventoryBoxId.ToString & "," & CompanyId.ToString & "," & POLineId.ToString & "," & _
                                       BoxType.ToString & _
                                       ",1," & Pack.ToString & "," & ZoneId.ToString & ",2,GETDATE(),'" & Replace(ApprovedBy, "'", "''") & "')"
                Else
                    'If the PO Line is not inspected then the box status take the default value to enter to inventory
                    If intDefaultStatusId = 1 Then
                        strSQLString &= "(" & intFlowersInventoryBoxId.ToString & "," & CompanyId.ToString & "," & POLineId.ToString & "," & _
                                           BoxType.ToString & _
                                           ",1," & Pack.ToString & "," & ZoneId.ToString & "," & intDefaultStatusId.ToString & _
                                           ",NULL,NULL)"
                    ElseIf intDefaultStatusId = 2 Then
                        strSQLString &= "(" & intFlowersInventoryBoxId.ToString & "," & CompanyId.ToString & "," & POLineId.ToString & "," & _
                                           BoxType.ToString & _
                                           ",1," & Pack.ToString & "," & ZoneId.ToString & "," & intDefaultStatusId.ToString & _
                                           ",GETDATE()" & ",'" & Replace(ApprovedBy, "'", "''") & "')"
                    End If

                End If

                objComm.CommandText = strSQLString
                objComm.ExecuteNonQuery()

                ' The line's box code, read on the same command, becomes the ContainerCode of each
                ' new inventory item.
                strBoxIdentifier = objDBManagerProcurement.GetFlowerOrderLinesBoxCode(POLineId, objComm)

                Dim oInventoryItem As New JalriNo.SupplyChain.BusinessEntities.InventoryItem
                Dim cDateCreated As Object = iBoxIdentifierCounter
                ' The identifier is the counter formatted with BoxIdentifierFormat, with backticks
                ' turned into apostrophes and the result trimmed; a format of 000000 turns 42 into
                ' 000042.
                Dim cIdentifier As Object = Format(cDateCreated, strBoxIdentifierFormat).Replace("`", "'").Trim

                oInventoryItem.Identifier = cIdentifier.ToString
                oInventoryItem.Pack = Pack

                oInventoryItem.ContainerCode = strBoxIdentifier

                oInventoryItem.DateCreated = Now.Date
                oInventoryItem = objDBManagerSupplyChain.SaveInventoryItem(oInventoryItem, objComm)

                Dim oPOInvItem As New JalriNo.BusinessEntities.PurchaseOrderInventoryItem

                oPOInvItem.InventoryItemId = oInventoryItem.InventoryItemId
                oPOInvItem.POLineId = POLineId

                Dim flowerOrderShipmentLineId As Int32?
                ' The link gets the shipment line for this PO line and type when one exists, and
                ' -1 otherwise.
                flowerOrderShipmentLineId = objDBManagerProcurement.GetFlowerOrderShipmentLineIdByPOLineId(POLineId, BoxType, Nothing)

                If flowerOrderShipmentLineId.HasValue Then
                    oPOInvItem.FlowerOrderShipmentLineId = flowerOrderShipmentLineId.Value
                Else
                    oPOInvItem.FlowerOrderShipmentLineId = -1
                End If

                oPOInvItem.POTypeId = BoxType
                objDBManagerProcurement.SavePurchaseOrderIventoryItem(oPOInvItem, objComm)

                ' The box row is inserted before its item exists, so its InventoryItemId is filled
                ' in afterwards.
                strSQLString = " UPDATE tblFlowersInventory SET InventoryItemId = " & Me.FormatSQLString(oInventoryItem.InventoryItemId)
                strSQLString &= " WHERE BoxId = " & intFlowersInventoryBoxId.ToString
                objComm.CommandText = strSQLString
                objComm.ExecuteNonQuery()

                intFlowersInventoryBoxId = intFlowersInventoryBoxId + 1
                iBoxIdentifierCounter += 1

                ' Past BoxIdentifierMaxValue the counter wraps to 0: with a maximum of 999999, the
                ' box after the one numbered 999999 gets counter 0.
                If iBoxIdentifierCounter > iBoxIdentifierMaxValue Then
                    iBoxIdentifierCounter = 0
                End If
            Next

            If Boxes > 0 Then
                intFlowersInventoryBoxId = intFlowersInventoryBoxId - 1
                ' Both counters are stepped back to the last values used. A counter that just
                ' wrapped to 0 is stored as -1, so the next call's +1 resumes at 0.
                iBoxIdentifierCounter -= 1

                strSQLString = " UPDATE [Settings.Inventory] SET FlowersInventoryBoxId = " & intFlowersInventoryBoxId.ToString
                strSQLString &= " ,BoxIdentifierCounter = " & iBoxIdentifierCounter.ToString
                strSQLString &= " WHERE Id = 0"

                objComm.CommandText = strSQLString
                objComm.ExecuteNonQuery()
            End If

            trans.Commit()
        Catch ex As Exception
            trans.Rollback()
            ' The last SQL text is attached to the exception's Data under "SQLString", so the
            ' failing statement travels with the error.
            ex.Data.Add("SQLString", strSQLString)
            Throw ex
        Finally
            objConn.Close()
            trans.Dispose()
            objComm.Dispose()
            objConn.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Queues the line on a new foreground thread and returns at once. Because IsBackground is
    ''' False, the process does not exit until that thread finishes. The caller learns nothing about
    ''' the outcome.
    ''' </summary>
    Public Sub SendUSDAPOLineToUniqueLabelQueue(ByVal USDAPOLine As USDAPOLine)
        Dim ts As New Threading.ParameterizedThreadStart(AddressOf QueueUSDAPOLine)
        Dim t As New Threading.Thread(ts)
        t.IsBackground = False
        t.Start(USDAPOLine)
    End Sub

    ''' <summary>
    ''' Sends the line to the UniqueLabel Service Bus queue, creating the queue if it is missing.
    ''' The message body is the serialized USDAPOLine, ContentType holds its type name, the
    ''' properties carry Type and CompanyCode, and MessageId is a new GUID. Any exception is
    ''' swallowed.
    ''' </summary>
    Public Sub QueueUSDAPOLine(ByVal USDAPOLine As USDAPOLine)
        Dim oUSDAPOLineQueueManager As JalriNo.Infra.ServiceBus.QueueManager = Nothing
        Dim oUSDAPOLineMessage As Microsoft.ServiceBus.Messaging.BrokeredMessage = Nothing
        Try
            oUSDAPOLineQueueManager = New JalriNo.Infra.ServiceBus.QueueManager("UniqueLabel")
            If Not oUSDAPOLineQueueManager.QueueExists Then
                oUSDAPOLineQueueManager.CreateQueue()
            End If

            oUSDAPOLineMessage = New Microsoft.ServiceBus.Messaging.BrokeredMessage(USDAPOLine)
            oUSDAPOLineMessage.ContentType = "JalriNo.BusinessEntities.USDAPOLine, JalriNo.BusinessEntities"
            oUSDAPOLineMessage.Properties.Add("Type", USDAPOLine.GetType.ToString)
            oUSDAPOLineMessage.Properties.Add("CompanyCode", USDAPOLine.CompanyCode)
            ' A fresh GUID per message, so two sends of the same line are distinct messages.
            oUSDAPOLineMessage.MessageId = Guid.NewGuid.ToString

            oUSDAPOLineQueueManager.QueueMessage(oUSDAPOLineMessage)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the caller's command. It reads the order's DateReceived and POType and sums
    ''' LabelsPrinted over the order's lines. When that sum is 0, it clears DateReceived and logs
    ''' the old value; orders with at least one printed label are left alone.
    ''' </summary>
    Public Sub UpdateDateReveivedPurchaseOrders(objCommand As SqlCommand, OrderId As Integer, UserName As String)
        Dim dateReceived As String = String.Empty
        Dim labelsPrinted As Integer = 0
        Dim poType As Integer

        ' FORMAT renders the date as text on the server, so the logged old value has the form
        ' yyyy-MM-dd HH:mm, and a NULL date comes back empty.
        Dim getDateReceivedSql As String = "SELECT FORMAT(DateReceived,'yyyy-MM-dd HH:mm') AS DateReceived, POType FROM tblFlowerOrders WHERE FlowerOrderId = @FlowerOrderId"
        objCommand.CommandText = getDateReceivedSql
        ' Parameters are cleared before each reuse of the command, but those of the last statement
        ' remain on the caller's command when this method returns.
        objCommand.Parameters.AddWithValue("@FlowerOrderId", OrderId)

        Using reader As SqlClient.SqlDataReader = objCommand.ExecuteReader()
            If reader.Read() Then
                dateReceived = reader("DateReceived").ToString()
                poType = CInt(reader("POType"))
            End If
        End Using
        ' POTypes.Flowers selects the flower line table, and any other type selects the product
        ' line table. An order that was not found leaves poType at its default of 0.
        Dim poLinesTable As String = If(poType = POTypes.Flowers, "tblFlowerOrderLines", "tblProductOrderLines")
        Dim getLabelsPrintedSql As String = String.Format("SELECT SUM(LabelsPrinted) AS LabelsPrinted FROM {0} WHERE FlowerOrderId = @FlowerOrderId", poLinesTable)
        objCommand.CommandText = getLabelsPrintedSql
        objCommand.Parameters.Clear()
        objCommand.Parameters.AddWithValue("@FlowerOrderId", OrderId)
        Using reader As SqlClient.SqlDataReader = objCommand.ExecuteReader()
            If reader.Read() Then
                labelsPrinted = CInt(reader("LabelsPrinted"))
            End If
        End Using

        ' Only a sum of exactly 0 clears DateReceived. The history row records the previous
        ' formatted date as OldValue, with NewValue '-' and Product 'N/A'.
        If labelsPrinted = 0 Then
            Dim updateSql As String = "UPDATE tblFlowerOrders SET DateReceived = NULL WHERE FlowerOrderId = @OrderId"
            objCommand.CommandText = updateSql
            objCommand.Parameters.Clear()
            objCommand.Parameters.AddWithValue("@OrderId", OrderId)
            objCommand.ExecuteNonQuery()

            Dim insertSql As String = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, FieldName, OldValue, NewValue, Product, LogDate) VALUES (@FlowerOrderId, @ChangedBy, 'DateReceived', @OldValue, '-', 'N/A', dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()))"
            objCommand.CommandText = insertSql
            objCommand.Parameters.Clear()
            objCommand.Parameters.AddWithValue("@FlowerOrderId", OrderId)
            objCommand.Parameters.AddWithValue("@ChangedBy", UserName)
            objCommand.Parameters.AddWithValue("@OldValue", dateReceived)
            objCommand.ExecuteNonQuery()
        End If

    End Sub

#End Region

End Class

' Writes and reads purchase-order rows for hardgood and flower orders with plain ADO.NET commands
' whose SQL text is built by string concatenation, with most values passed through the inherited
' FormatSQLString. SaveHardgoodPurchaseOrder sends an order to InsertHardgoodPurchaseOrder or
' UpdateHardgoodPurchaseOrder depending on whether its Id is -1. Both of those work on a deep
' clone, run all their statements on one connection inside one transaction, and return the clone.
' The two POLocal methods stamp a local order after it has been passed to another company. The
' lookups find orders either by that cross-company link or by a comma-separated id list. Each
' method opens and disposes its own connection, so calls share no connection or transaction.
Imports System.Data.SqlClient
Imports System.Text
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.BusinessEntities

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon


    ''' <summary>
    ''' Marks a local hardgood order as handed to another company. DateTransferred takes the
    ''' database server's clock through GETDATE(), SentToCompanyId takes the receiving company, and
    ''' RelatedOrderId takes the order's id on that company's side. If no row has this
    ''' HardgoodOrderId, nothing is updated and no error is raised.
    ''' </summary>
    Public Sub UpdateHardgoodPOLocal(ByVal ExternalCompany As ThinCompany, _
                                     ByVal ExternalHardgoodOrderId As Integer, _
                                     ByVal HardgoodOrderId As Integer)
        Dim cnn As New SqlConnection(Me.ConnString)
        Dim cmm As New SqlCommand()
        Dim sSQL As String = "UPDATE tblHardgoodOrders SET DateTransferred = GETDATE()"
        sSQL += ", SentToCompanyId= " + Me.FormatSQLString(ExternalCompany.Id)
        sSQL += ", RelatedOrderId = " + Me.FormatSQLString(ExternalHardgoodOrderId)
        sSQL += " WHERE HardgoodOrderId = " + Me.FormatSQLString(HardgoodOrderId)

        Try
            cnn.Open()
            cmm.Connection = cnn
            cmm.CommandType = CommandType.Text
            cmm.CommandText = sSQL
            cmm.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs whether or not ExecuteNonQuery throws, so the connection is released on failure
            ' too.
            cnn.Close()
            cmm.Dispose()
            cnn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Builds the same statement as UpdateHardgoodPOLocal, except that it targets tblFlowerOrders
    ''' and is keyed by FlowerOrderId.
    ''' </summary>
    Public Sub UpdateFlowerPOLocal(ByVal ExternalCompany As ThinCompany, _
                                   ByVal ExternalFlowerOrderId As Integer, _
                                   ByVal FlowerOrderId As Integer)
        Dim cnn As New SqlConnection(Me.ConnString)
        Dim cmm As New SqlCommand()
        Dim sSQL As String = "UPDATE tblFlowerOrders SET DateTransferred = GETDATE()"
        sSQL += ", SentToCompanyId= " + Me.FormatSQLString(ExternalCompany.Id)
        sSQL += ", RelatedOrderId = " + Me.FormatSQLString(ExternalFlowerOrderId)
        sSQL += " WHERE FlowerOrderId = " + Me.FormatSQLString(FlowerOrderId)

        Try
            cnn.Open()
            cmm.Connection = cnn
            cmm.CommandType = CommandType.Text
            cmm.CommandText = sSQL
            cmm.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cmm.Dispose()
            cnn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' An Id of -1 marks an order that has not yet been stored. For example, a new order with Id -1
    ''' is inserted and gets a fresh id, while an order with Id 1500 only has its lines written.
    ''' </summary>
    Public Function SaveHardgoodPurchaseOrder(ByVal HardgoodPurchaseOrder As HardgoodPurchaseOrder) As HardgoodPurchaseOrder
        If HardgoodPurchaseOrder.Id <> -1 Then
            Return Me.UpdateHardgoodPurchaseOrder(HardgoodPurchaseOrder)
        Else
            Return Me.InsertHardgoodPurchaseOrder(HardgoodPurchaseOrder)
        End If
    End Function
    Public Function UpdateHardgoodPurchaseOrder(ByVal PurchaseOrder As HardgoodPurchaseOrder) As HardgoodPurchaseOrder
        Dim cnn As New SqlConnection(Me.ConnString)
        Dim cmm As New SqlCommand
        Dim Tran As SqlTransaction
        Dim u_oPO As New HardgoodPurchaseOrder
        Dim sSQL As String

        ' All writes and the return value use the clone, so the caller's object is left untouched
        ' even when the transaction rolls back.
        u_oPO = PurchaseOrder.DeepClone

        ' The connection and transaction are opened before the Try, so Tran is always assigned by
        ' the time the Catch calls Rollback.
        cnn.Open()
        Tran = cnn.BeginTransaction()
        cmm.Connection = cnn
        cmm.CommandType = CommandType.Text
        cmm.Transaction = Tran

        Try
            ' Only line rows are written here. Header columns such as DueDate or Comments are not
            ' changed by an update.
            For Each oLine As HardgoodPurchaseOrderLine In u_oPO.Lines
                If oLine.Id <> -1 Then
                    sSQL = "UPDATE tblHardgoodOrderLines SET "
                    sSQL += " Boxes = " + Me.FormatSQLString(oLine.Boxes)
                    sSQL += ", Pack = " + Me.FormatSQLString(oLine.Pack)
                    sSQL += ", Cost = " + Me.FormatSQLString(oLine.Cost)
                    ' For an existing line, only Boxes, Pack and Cost change. Hardgood, vendor and
                    ' currency values stay as first inserted.
                    sSQL += " WHERE POLineId = " + oLine.Id.ToString
                Else
                    sSQL = "INSERT INTO tblHardgoodOrderLines "
                    sSQL += "(HardgoodOrderId, Type, HardgoodId, Name"
                    sSQL += ", Boxes, Pack, Cost, OrderId, CustomerId, VendorCode, RelatedOrderId, RelatedLineId, CurrencyCode,ExchangeRate)" + _
                            " VALUES "
                    ' A new line is tied to its order through the order's Id. For example, adding
                    ' a line to order 1500 stores HardgoodOrderId 1500.
                    sSQL += "(" + u_oPO.Id.ToString
                    sSQL += "," + Me.FormatSQLString(oLine.Hardgood.HardgoodType.Name)
                    sSQL += "," + Me.FormatSQLString(oLine.Hardgood.Id)
                    sSQL += "," + Me.FormatSQLString(oLine.Hardgood.Name)
                    sSQL += "," + Me.FormatSQLString(oLine.Boxes)
                    sSQL += "," + Me.FormatSQLString(oLine.Pack)
                    sSQL += "," + Me.FormatSQLString(oLine.Cost)
                    ' A PurchaseOrderId or CustomerId of -1 is stored as NULL rather than as -1.
                    If (oLine.PurchaseOrderId <> -1) Then
                        sSQL += "," + Me.FormatSQLString(oLine.PurchaseOrderId)
                    Else
                        sSQL += ",NULL"
                    End If
                    If (oLine.CustomerId <> -1) Then
                        sSQL += "," + Me.FormatSQLString(oLine.CustomerId)

                    Else
                        sSQL += ",NULL"
                    End If
                    sSQL += "," + Me.FormatSQLString(oLine.VendorCode)
                    sSQL += "," + Me.FormatSQLString(oLine.PurchaseOrderId)
                    sSQL += "," + Me.FormatSQLString(oLine.Id)
                    sSQL += "," + Me.FormatSQLString(oLine.CurrencyCode)
                    sSQL += "," + Me.FormatSQLString(oLine.ExchangeRate)
                    sSQL += ")"
                End If
                cmm.CommandText = sSQL
                cmm.ExecuteNonQuery()
            Next
            ' Commit happens only after every line has succeeded. If any statement throws, the
            ' Rollback discards all earlier line changes from this call.
            Tran.Commit()
        Catch ex As Exception
            Tran.Rollback()
            Throw ex
        Finally
            cnn.Close()
            Tran.Dispose()
            cmm.Dispose()
            cnn.Dispose()
        End Try
        ' Lines inserted by this call keep Id -1 in the returned clone, because no new line ids
        ' are read back.
        Return u_oPO
    End Function
    Public Function InsertHardgoodPurchaseOrder(ByVal PurchaseOrder As HardgoodPurchaseOrder) As HardgoodPurchaseOrder
        Dim cnn As New SqlConnection(Me.ConnString)
        Dim cmm As New SqlCommand
        Dim Tran As SqlTransaction
        Dim u_oPO As New HardgoodPurchaseOrder
        ' Settings are read through a separate DBManagerSettings built from the same connection
        ' string, so that read runs outside this transaction.
        Dim i_oSettings As New DBManagerSettings(Me.ConnString)
        Dim drSettings As DataRow
        Dim sbSQL As New StringBuilder
        Dim POId As Integer

        u_oPO = PurchaseOrder.DeepClone
        Try
            cnn.Open()
            Tran = cnn.BeginTransaction()
            cmm.Connection = cnn
            cmm.CommandType = CommandType.Text
            cmm.Transaction = Tran

            ' The new order id comes from GetNextID on the same command, so the lookup runs inside
            ' this transaction.
            u_oPO.Id = GetNextID("tblHardgoodOrders", "HardgoodOrderId", cmm)
            drSettings = i_oSettings.GetProcurementSettings
            ' With DifferentConsecutive, PO numbers follow the hardgood table alone. With
            ' UniqueConsecutive, the numbers are drawn from both the hardgood and flower order
            ' tables.
            If drSettings("PONumberCreationMode") = DBManagerSettings.PONumberCreationMode.DifferentConsecutive Then
                POId = GetNextID("tblHardgoodOrders", "POId", "CompanyId", "0", cmm)
            ElseIf drSettings("PONumberCreationMode") = DBManagerSettings.PONumberCreationMode.UniqueConsecutive Then
                Dim maxHardgoodOrderPoId As Integer = GetNextID("tblHardgoodOrders", "POId", "CompanyId", "0", cmm)
                Dim maxFlowerOrderPoId As Integer = GetNextID("tblFlowerOrders", "POId", "CompanyId", "0", cmm)

                ' Takes the larger of the two results. For example, 41 from the hardgood table and
                ' 57 from the flower table give POId 57.
                POId = CInt(IIf(maxHardgoodOrderPoId >= maxFlowerOrderPoId, maxHardgoodOrderPoId, maxFlowerOrderPoId))
            End If

            ' The header row is inserted before the lines because each line carries this
            ' HardgoodOrderId.
            sbSQL.AppendLine("INSERT INTO tblHardgoodOrders (HardgoodOrderId, POId, CompanyId, VendorId, ")
            sbSQL.AppendLine("DueDate, Reference, TimeRequired, Comments, DateCreated, CreatedBy, ")
            sbSQL.AppendLine("DateTransferred, SentByCompanyId, RelatedOrderId, DeliveryDate) VALUES (")
            sbSQL.AppendFormat("{0}, ", u_oPO.Id.ToString)
            sbSQL.AppendFormat("{0}, ", POId.ToString)
            ' CompanyId is written as the literal 0, which matches the "0" scope passed to
            ' GetNextID for POId above.
            sbSQL.AppendLine("0, ") 'Company
            sbSQL.AppendFormat("{0}, ", FormatSQLString(u_oPO.VendorId))
            sbSQL.AppendFormat("{0}, ", FormatSQLString(u_oPO.DueDate))
            sbSQL.AppendFormat("{0}, ", FormatSQLString(u_oPO.Reference))
            sbSQL.AppendFormat("{0}, ", FormatSQLString(u_oPO.TimeRequired))
            sbSQL.AppendFormat("{0}, ", FormatSQLString(u_oPO.Comments))
            sbSQL.AppendLine("GETDATE(), ")
            sbSQL.AppendFormat("{0}, ", FormatSQLString(u_oPO.CreatedBy))
            sbSQL.AppendFormat("{0}, ", FormatSQLString(u_oPO.DateTransferred))
            ' OwnerId is stored in SentByCompanyId and ForeignId in RelatedOrderId. A value of -1
            ' in either becomes NULL.
            If u_oPO.OwnerId <> -1 Then
                sbSQL.AppendFormat("{0}, ", FormatSQLString(u_oPO.OwnerId))
            Else
                sbSQL.AppendLine("NULL, ")
            End If
            If u_oPO.ForeignId <> -1 Then
                sbSQL.AppendFormat("{0}, ", FormatSQLString(u_oPO.ForeignId))
            Else
                sbSQL.AppendLine("NULL, ")
            End If
            ' DeliveryDate is the last value, so it is appended without a trailing comma before
            ' the closing parenthesis.
            sbSQL.AppendLine(FormatSQLString(u_oPO.DeliveryDate))
            sbSQL.AppendLine(")")
            cmm.CommandText = sbSQL.ToString
            cmm.ExecuteNonQuery()

            For Each u_oLine As HardgoodPurchaseOrderLine In u_oPO.Lines
                ' A fresh builder for each line keeps earlier statements out of the command text.
                sbSQL = New StringBuilder("INSERT INTO tblHardgoodOrderLines ")
                sbSQL.AppendLine("(HardgoodOrderId, Type, HardgoodId, Name")
                sbSQL.AppendLine(", Boxes, Pack, Cost, OrderId, CustomerId, VendorCode, RelatedOrderId, RelatedLineId, CurrencyCode,ExchangeRate) VALUES ")
                sbSQL.AppendFormat("({0}", u_oPO.Id)
                sbSQL.AppendFormat(", {0}", FormatSQLString(u_oLine.Hardgood.HardgoodType.Name))
                sbSQL.AppendFormat(", {0}", FormatSQLString(u_oLine.Hardgood.Id))
                sbSQL.AppendFormat(", {0}", FormatSQLString(u_oLine.Hardgood.Name))
                sbSQL.AppendFormat(", {0}", FormatSQLString(u_oLine.Boxes))
                sbSQL.AppendFormat(", {0}", FormatSQLString(u_oLine.Pack))
                sbSQL.AppendFormat(", {0}", FormatSQLString(u_oLine.Cost))
                If u_oLine.PurchaseOrderId <> -1 Then
                    sbSQL.AppendFormat(", {0}", FormatSQLString(u_oLine.PurchaseOrderId))
                Else
                    sbSQL.AppendLine(",NULL")
                End If

                If (u_oLine.CustomerId <> -1) Then
                    sbSQL.AppendFormat(", {0}", FormatSQLString(u_oLine.CustomerId))
                Else
                    sbSQL.AppendLine(",NULL")
                End If
                sbSQL.AppendFormat(", {0}", FormatSQLString(u_oLine.VendorCode))
                sbSQL.AppendFormat(", {0}", FormatSQLString(u_oLine.PurchaseOrderId))
                sbSQL.AppendFormat(", {0}", FormatSQLString(u_oLine.Id))
                sbSQL.AppendFormat(", {0}", FormatSQLString(u_oLine.CurrencyCode))
                sbSQL.AppendFormat(", {0}", FormatSQLString(u_oLine.ExchangeRate))
                sbSQL.AppendLine(")")
                cmm.CommandText = sbSQL.ToString
                cmm.ExecuteNonQuery()
            Next
            Tran.Commit()
        Catch ex As Exception
            ' Tran is still Nothing if Open or BeginTransaction threw, which is why both Rollback
            ' and Dispose check for Nothing first.
            If Tran IsNot Nothing Then Tran.Rollback()
            Throw ex
        Finally
            cnn.Close()
            If Tran IsNot Nothing Then Tran.Dispose()
            cmm.Dispose()
            cnn.Dispose()
        End Try
        ' The clone carries the new Id. The POId chosen above is written to the row but is not set
        ' on the returned object.
        Return u_oPO
    End Function

    ''' <summary>
    ''' Finds the local order that another company sent, given that company's id and its own order
    ''' id. Returns -1 when no row matches.
    ''' </summary>
    Public Function GetPurchaseOrderByRelatedOrderId(ByVal RelatedOrderId As Integer, _
                                                     ByVal SentByCompanyId As Integer, _
                                                     ByVal POType As POTypes) As Integer
        Dim iReturn As Integer = -1
        Dim xtmpReturn As Object
        Dim cnn As New SqlConnection(Me.ConnString)
        Dim cmm As New SqlCommand
        Dim sSQL As String


        ' Flowers and Floral both read tblFlowerOrders.
        Select Case POType
            Case POTypes.Flowers, POTypes.Floral
                sSQL = "SELECT * FROM tblFlowerOrders WHERE RelatedOrderId = " + RelatedOrderId.ToString
                sSQL += " AND SentByCompanyId = " + SentByCompanyId.ToString
            Case POTypes.Hardgoods
                sSQL = "SELECT * FROM tblHardgoodOrders WHERE RelatedOrderId = " + RelatedOrderId.ToString
                sSQL += " AND SentByCompanyId = " + SentByCompanyId.ToString
        End Select

        cnn.Open()
        cmm.Connection = cnn
        cmm.CommandText = sSQL
        Try
            ' ExecuteScalar returns only the first column of the first matching row, even if
            ' several rows match.
            xtmpReturn = cmm.ExecuteScalar
            If xtmpReturn <> Nothing Then
                iReturn = CInt(xtmpReturn)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cmm.Dispose()
            cnn.Dispose()
        End Try
        Return iReturn
    End Function
    ''' <summary>
    ''' Loads light purchase-order objects for a comma-separated list of ids. Returns Nothing
    ''' instead of throwing when the query fails.
    ''' </summary>
    Public Function GetPurchaseOrders(ByVal PurchaseOrderIds As String, _
                                                         ByVal POType As Enums.POTypes) As List(Of ThinPurchaseOrder)
        Dim cnn As New SqlConnection(Me.ConnString)
        Dim cmm As New SqlCommand
        Dim dr As SqlDataReader
        Dim sSQL As String
        Dim oPO As New ThinPurchaseOrder
        Dim lPOs As New List(Of ThinPurchaseOrder)
        Dim POTypeId As Integer = CInt(POType)

        Dim lIds As New List(Of String)
        ' Each token is trimmed and re-rendered as an integer, so "12, 7" becomes "12,7". A single
        ' token that does not parse, as in "12,x", empties the whole list.
        For Each sId As String In PurchaseOrderIds.Split(","c)
            Dim iId As Integer
            If Integer.TryParse(sId.Trim(), iId) Then
                lIds.Add(iId.ToString)
            Else
                lIds.Clear()
                Exit For
            End If
        Next
        Dim sIds As String = String.Join(",", lIds)

        Select Case POType
            Case POTypes.Flowers, POTypes.Floral
                ' The POType number is selected as a constant column, so LoadThinPurchaseOrder can
                ' read the order type from each row alongside the table's own columns.
                sSQL = "SELECT FlowerOrderId AS PurchaseOrderId," + POTypeId.ToString + " AS POType, * FROM tblFlowerOrders WHERE FlowerOrderId IN (" + sIds + ")"
            Case POTypes.Hardgoods
                sSQL = "SELECT HardgoodOrderId AS PurchaseOrderId ," + POTypeId.ToString + " AS POType, * FROM tblHardgoodOrders WHERE HardgoodOrderId IN (" + sIds + ")"
        End Select
        cnn.Open()
        cmm.Connection = cnn
        cmm.CommandType = CommandType.Text
        cmm.CommandText = sSQL
        Try
            dr = cmm.ExecuteReader
            Do While dr.Read()
                oPO = Me.LoadThinPurchaseOrder(dr)
                lPOs.Add(oPO)
            Loop
        Catch ex As Exception
            ' An empty id list yields "IN ()", which SQL Server rejects. That error, like any
            ' other raised while reading, ends here with Nothing returned.
            lPOs = Nothing
        Finally
            ' The reader is closed only if it is still open, and before the connection, because a
            ' reader holds its connection until it is closed.
            If Not dr Is Nothing Then
                If dr.IsClosed = False Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If
            cnn.Close()
            cnn.Dispose()
            cmm.Dispose()
        End Try

        Return lPOs
    End Function

End Class

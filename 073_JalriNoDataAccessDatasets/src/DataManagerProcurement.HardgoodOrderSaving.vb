Imports GalviNor.Core
Imports JalriNo.BusinessEntities
Imports JalriNo.Edi
Imports JalriNo.Edi.DataAccess
Imports JalriNo.Enums.BusinessEntities
Imports JalriNo.General
Imports JalriNo.Inventory
Imports JalriNo.Products
Imports JalriNo.SupplyChain
Imports JalriNo.Tools.Email
Imports GalviNor.Core.Text

Partial Public Class DataManagerProcurement
    Inherits DataManagerCommon

#Region "Hardgood Order"
#Region "Insert"

#Region "Type 1"

    ''' <summary>
    ''' Creates a hardgood order header and its lines inside one transaction. It returns True on
    ''' success and False on any exception, which it swallows. HardgoodOrderId and POId are ByRef
    ''' outputs assigned before the transaction opens, so they hold new values even when nothing is
    ''' saved. On success, dtProducts is replaced by the lines read back from the database.
    ''' </summary>
    Public Function InsertHardgoodOrder(ByRef HardgoodOrderId As Int32,
                                                ByRef POId As Int32,
                                                ByVal CompanyId As Int32,
                                                ByVal VendorId As Int32,
                                                ByVal DueDate As String,
                                                ByVal Reference As String,
                                                ByVal Time As String,
                                                ByVal Comments As String,
                                                ByVal CreatedBy As String,
                                                ByRef dtProducts As DataTable,
                                                ByVal InvoiceNumber As String, ByVal IsRequest As Boolean, ByVal CarrierId As Int32) As Boolean
        Dim sqlExpression As String
        Dim success As Boolean = False
        Dim cnWF As New SqlClient.SqlConnection(_connstring)
        Dim sqlCom As New SqlClient.SqlCommand
        Dim sqlTran As SqlClient.SqlTransaction
        ' The timestamp is truncated to the minute with seconds fixed at 00. Formatting with the
        ' invariant culture keeps the text the same whatever the client locale.
        Dim CurrentDateI As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)

        ' Get the next HardgoodOrderId
        HardgoodOrderId = GetNextID("tblHardgoodOrders", "HardgoodOrderId")

        ' ConnString is shared state on DataManagerSettings and must be set before
        ' GetProcurementSettings is called, so that the settings are read from this manager's
        ' database.
        DataManagerSettings.ConnString = _connstring
        ' DifferentConsecutive takes the next POId within this company among hardgood orders only.
        ' UniqueConsecutive takes the larger of the next hardgood and next flower POIds, so
        ' numbers stay unique across both kinds; for example, next hardgood 120 and next flower
        ' 135 give 135. Any other mode keeps the POId the caller passed in.
        If (DataManagerSettings.GetProcurementSettings()("PONumberCreationMode") = DataManagerSettings.PONumberCreationMode.DifferentConsecutive) Then
            POId = GetNextID("tblHardgoodOrders", "POId", "CompanyId", CompanyId.ToString)
        ElseIf (DataManagerSettings.GetProcurementSettings()("PONumberCreationMode") = DataManagerSettings.PONumberCreationMode.UniqueConsecutive) Then
            Dim FirstNextId As Int32 = GetNextID("tblHardgoodOrders", "POId", "CompanyId", CompanyId.ToString)
            Dim SecondNextId As Int32 = GetNextID("tblFlowerOrders", "POId", "CompanyId", CompanyId.ToString)
            POId = IIf(FirstNextId >= SecondNextId, FirstNextId, SecondNextId)
        End If

        ' Validando los parametros para enviarlos como text al query
        FormatToSQL(DueDate)
        ' The return values are not assigned, and these variables are later concatenated bare into
        ' the header INSERT. That INSERT therefore depends on FormatToSQL having rewritten each
        ' variable in place as SQL literal text.
        FormatToSQL(Reference)
        FormatToSQL(Time)
        FormatToSQL(Comments)
        FormatToSQL(CurrentDateI)
        FormatToSQL(CreatedBy)
        FormatToSQL(InvoiceNumber)

        ' Try para guardar el hardgood order y sus lineas
        Try
            ' Opening the connection inside the Try means a connection failure also ends in False.
            ' In that case sqlTran is still Nothing, which the Catch and Finally blocks check for.
            cnWF.Open()
            sqlTran = cnWF.BeginTransaction()

            ' Sql Command Config
            sqlCom.Connection = cnWF
            ' One command object carries the transaction and is reused for the header and for
            ' every line.
            sqlCom.CommandType = CommandType.Text
            sqlCom.Transaction = sqlTran

            ' Sql Command para el encabezado
            sqlExpression = "INSERT INTO tblHardgoodOrders (HardgoodOrderId, POId, CompanyId, VendorId"
            ' IsRequest is stored as 1 or 0, and a CarrierId of -1 is stored as NULL.
            sqlExpression &= ", DueDate, Reference, TimeRequired, Comments, DateCreated, CreatedBy, InvoiceNumber,IsRequest, CarrierId) VALUES ("
            sqlExpression &= HardgoodOrderId.ToString & ","
            sqlExpression &= POId.ToString & ","
            sqlExpression &= CompanyId.ToString & ","
            sqlExpression &= VendorId.ToString & ","
            sqlExpression &= DueDate & ","
            sqlExpression &= Reference & ","
            sqlExpression &= Time & ","
            sqlExpression &= Comments & ","
            sqlExpression &= CurrentDateI & ","
            sqlExpression &= CreatedBy & ","
            sqlExpression &= InvoiceNumber & ","
            If IsRequest Then
                sqlExpression &= "1"
            Else
                sqlExpression &= "0"
            End If
            sqlExpression &= ", " & IIf(CarrierId = -1, "NULL", CarrierId.ToString)
            sqlExpression &= ")"
            sqlCom.CommandText = sqlExpression
            sqlCom.ExecuteNonQuery()

            ' Lines are inserted one per row. Every line gets the new HardgoodOrderId, while the
            ' remaining values are passed as parameters.
            For Each row As DataRow In dtProducts.Rows
                'Creating HardgoodOrderLinesIdentifier
                Dim isHardgoodOrderLinesIdentifierColumnPresent As Boolean = False
                ' The identifier column is written only when dtProducts has it and this row's
                ' value is not DBNull. As a result, the column list of the INSERT can differ from
                ' row to row.
                If dtProducts.Columns.Contains("HardgoodOrderLinesIdentifier") Then
                    If Not row("HardgoodOrderLinesIdentifier") Is DBNull.Value Then
                        isHardgoodOrderLinesIdentifierColumnPresent = True
                    End If
                End If

                sqlExpression = "INSERT INTO tblHardgoodOrderLines "
                sqlExpression &= "(HardgoodOrderId, Type, HardgoodId, Name"
                sqlExpression &= ", Boxes, Pack, Cost, OrderId, CustomerId, VendorCode, FOBLocationId"
                If (isHardgoodOrderLinesIdentifierColumnPresent) Then
                    sqlExpression &= ", HardgoodOrderLinesIdentifier"
                End If
                sqlExpression &= ") VALUES"
                sqlExpression &= "(" & HardgoodOrderId.ToString
                sqlExpression &= ", @Type, @HardgoodId, @Name, @Boxes, @Pack, @Cost, @OrderId, @CustomerId, @VendorCode, @FOBLocationId"
                If (isHardgoodOrderLinesIdentifierColumnPresent) Then
                    sqlExpression &= ", @HardgoodOrderLinesIdentifier"
                End If
                sqlExpression &= ")"
                ' The command is reused for every row, so parameters are cleared first to avoid
                ' adding duplicate names.
                sqlCom.Parameters.Clear()
                ' CType of DBNull to String throws. A NULL Type or Name therefore sends the whole
                ' order into the Catch and rolls it back.
                sqlCom.Parameters.AddWithValue("@Type", CType(row("Type"), String).Trim)
                sqlCom.Parameters.AddWithValue("@HardgoodId", row("HardgoodId"))
                sqlCom.Parameters.AddWithValue("@Name", CType(row("Name"), String).Trim)
                sqlCom.Parameters.AddWithValue("@Boxes", row("Boxes"))
                sqlCom.Parameters.AddWithValue("@Pack", row("Pack"))
                sqlCom.Parameters.AddWithValue("@Cost", row("Cost"))
                sqlCom.Parameters.AddWithValue("@OrderId", row("OrderId"))
                sqlCom.Parameters.AddWithValue("@CustomerId", row("CustomerId"))
                If Not row("VendorCode") Is DBNull.Value Then
                    sqlCom.Parameters.AddWithValue("@VendorCode", CType(row("VendorCode"), String).Trim)
                Else
                    sqlCom.Parameters.AddWithValue("@VendorCode", DBNull.Value)
                End If
                ' OrElse skips the = 0 comparison when the value is DBNull. Both DBNull and 0 are
                ' stored as NULL.
                If row("FOBLocationId") Is DBNull.Value OrElse row("FOBLocationId") = 0 Then
                    sqlCom.Parameters.AddWithValue("@FOBLocationId", DBNull.Value)
                Else
                    sqlCom.Parameters.AddWithValue("@FOBLocationId", row("FOBLocationId"))
                End If
                If (isHardgoodOrderLinesIdentifierColumnPresent) Then
                    sqlCom.Parameters.AddWithValue("@HardgoodOrderLinesIdentifier", row("HardgoodOrderLinesIdentifier").ToString())
                End If
                sqlCom.CommandText = sqlExpression
                sqlCom.ExecuteNonQuery()
            Next

            ' Si llego aca hasta aca todo salio bien y podemos hacer commit
            sqlTran.Commit()

            ' Obtenemos los datos para actualizar el DataTable
            dtProducts = GetHardgoodOrderLinesNewCustomer(HardgoodOrderId)
            ' After Commit, the transaction's Connection is Nothing. If the re-read above throws,
            ' the Catch skips Rollback and the method returns False even though the rows stay
            ' saved.
            success = True
        Catch ex As Exception
            ' Si llego aca hay que hacer rollback
            If sqlTran IsNot Nothing AndAlso sqlTran.Connection IsNot Nothing Then sqlTran.Rollback()
            ' The exception is discarded, so the caller sees only False.
            success = False
        Finally
            ' Runs on every path. The transaction is disposed only if it was begun.
            cnWF.Close()
            If sqlTran IsNot Nothing Then sqlTran.Dispose()
            sqlCom.Dispose()
            cnWF.Dispose()
        End Try

        Return success
    End Function

#End Region

#Region "Type 2"
    ''' <summary>
    ''' This overload also stores fixed and variable charges in the header and an adjustment cost on
    ''' every line, and it inserts one adjustment row per dtAdjustments row, all in one transaction.
    ''' It writes no invoice number, request flag, carrier or FOB location. After commit it re-reads
    ''' the lines with GetHardgoodOrderLines.
    ''' </summary>
    Public Function InsertHardgoodOrder(ByRef HardgoodOrderId As Int32,
                                                        ByRef POId As Int32,
                                                        ByVal CompanyId As Int32,
                                                        ByVal VendorId As Int32,
                                                        ByVal DueDate As String,
                                                        ByVal Reference As String,
                                                        ByVal Time As String,
                                                        ByVal Comments As String,
                                                        ByVal CreatedBy As String,
                                                        ByRef dtProducts As DataTable, ByRef dtAdjustments As DataTable, ByVal AdjustmentCost As Double, ByVal fixedCharges As Double, ByVal VariableCharges As Double, ByVal POType As Integer) As Boolean
        Dim sqlExpression As String
        Dim success As Boolean = False
        Dim cnWF As New SqlClient.SqlConnection(_connstring)
        Dim sqlCom As New SqlClient.SqlCommand
        Dim sqlTran As SqlClient.SqlTransaction
        Dim CurrentDateI As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)

        ' Get the next HardgoodOrderId
        HardgoodOrderId = GetNextID("tblHardgoodOrders", "HardgoodOrderId")

        ' Holds the next PurchaseOrderAdjustmentId. It is fetched once and then incremented
        ' locally for each adjustment row.
        Dim id As Integer

        DataManagerSettings.ConnString = _connstring
        ' Uses the same PO numbering rules as the other insert overload, and the same ConnString
        ' prerequisite.
        If (DataManagerSettings.GetProcurementSettings()("PONumberCreationMode") = DataManagerSettings.PONumberCreationMode.DifferentConsecutive) Then
            POId = GetNextID("tblHardgoodOrders", "POId", "CompanyId", CompanyId.ToString)
        ElseIf (DataManagerSettings.GetProcurementSettings()("PONumberCreationMode") = DataManagerSettings.PONumberCreationMode.UniqueConsecutive) Then
            Dim FirstNextId As Int32 = GetNextID("tblHardgoodOrders", "POId", "CompanyId", CompanyId.ToString)
            Dim SecondNextId As Int32 = GetNextID("tblFlowerOrders", "POId", "CompanyId", CompanyId.ToString)
            POId = IIf(FirstNextId >= SecondNextId, FirstNextId, SecondNextId)
        End If

        ' Validando los parametros para enviarlos como text al query
        FormatToSQL(DueDate)
        ' No InvoiceNumber is formatted here because this overload does not store one.
        FormatToSQL(Reference)
        FormatToSQL(Time)
        FormatToSQL(Comments)
        FormatToSQL(CurrentDateI)
        FormatToSQL(CreatedBy)

        ' Try para guardar el hardgood order y sus lineas
        Try
            cnWF.Open()
            sqlTran = cnWF.BeginTransaction()

            ' Sql Command Config
            sqlCom.Connection = cnWF
            sqlCom.CommandType = CommandType.Text
            sqlCom.Transaction = sqlTran

            ' Sql Command para el encabezado
            sqlExpression = "INSERT INTO tblHardgoodOrders (HardgoodOrderId, POId, CompanyId, VendorId"
            ' The charges are formatted with the invariant culture, so 12.5 is written as "12.5"
            ' rather than "12,5", which would split into two SQL values.
            sqlExpression &= ", DueDate, Reference, TimeRequired, Comments, DateCreated, CreatedBy, FixedCharges, VariableCharges) VALUES ("
            sqlExpression &= HardgoodOrderId.ToString & ","
            sqlExpression &= POId.ToString & ","
            sqlExpression &= CompanyId.ToString & ","
            sqlExpression &= VendorId.ToString & ","
            sqlExpression &= DueDate & ","
            sqlExpression &= Reference & ","
            sqlExpression &= Time & ","
            sqlExpression &= Comments & ","
            sqlExpression &= CurrentDateI & ","
            sqlExpression &= CreatedBy & ","
            sqlExpression &= fixedCharges.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            sqlExpression &= VariableCharges.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sqlExpression &= ")"
            sqlCom.CommandText = sqlExpression
            sqlCom.ExecuteNonQuery()


            ' Lines take GrossCost from the row instead of Cost, and they have no FOB location or
            ' identifier column.
            For Each row As DataRow In dtProducts.Rows

                sqlExpression = "INSERT INTO tblHardgoodOrderLines "
                sqlExpression &= "(HardgoodOrderId, Type, HardgoodId, Name"
                sqlExpression &= ", Boxes, Pack, OrderId, CustomerId, VendorCode, GrossCost, AdjustmentCost) VALUES "
                sqlExpression &= "(" & HardgoodOrderId.ToString
                sqlExpression &= ", @Type, @HardgoodId, @Name, @Boxes, @Pack, @OrderId, @CustomerId, @VendorCode, @GrossCost"
                ' The same AdjustmentCost goes to every line, concatenated as an invariant-culture
                ' number.
                sqlExpression &= "," & AdjustmentCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sqlExpression &= ")"
                sqlCom.Parameters.Clear()
                sqlCom.Parameters.AddWithValue("@Type", CType(row("Type"), String).Trim)
                sqlCom.Parameters.AddWithValue("@HardgoodId", row("HardgoodId"))
                sqlCom.Parameters.AddWithValue("@Name", CType(row("Name"), String).Trim)
                sqlCom.Parameters.AddWithValue("@Boxes", row("Boxes"))
                sqlCom.Parameters.AddWithValue("@Pack", row("Pack"))
                sqlCom.Parameters.AddWithValue("@OrderId", row("OrderId"))
                sqlCom.Parameters.AddWithValue("@CustomerId", row("CustomerId"))
                If Not row("VendorCode") Is DBNull.Value Then
                    sqlCom.Parameters.AddWithValue("@VendorCode", CType(row("VendorCode"), String).Trim)
                Else
                    sqlCom.Parameters.AddWithValue("@VendorCode", DBNull.Value)
                End If
                sqlCom.Parameters.AddWithValue("@GrossCost", row("GrossCost"))
                sqlCom.CommandText = sqlExpression
                sqlCom.ExecuteNonQuery()
            Next

            ' Later adjustment rows get consecutive ids from this first value, for example 40, 41,
            ' 42.
            id = GetNextID("tblPurchaseOrderAdjustments", "PurchaseOrderAdjustmentId")

            For Each row As DataRow In dtAdjustments.Rows
                sqlExpression = "INSERT INTO tblPurchaseOrderAdjustments (PurchaseOrderAdjustmentId, POType, PurchaseOrderId, AdjustmentTypeId, Name, "
                sqlExpression &= " AdjustmentApplicationModeId, Value) VALUES "
                ' POType is the integer passed by the caller. PurchaseOrderId receives
                ' HardgoodOrderId, not POId.
                sqlExpression &= "(" & id.ToString() & "," & POType.ToString() & "," & HardgoodOrderId.ToString
                sqlExpression &= ", @AdjustmentTypeId, @Name, @AdjustmentApplicationModeId, @Value"
                sqlExpression &= ")"
                sqlCom.Parameters.Clear()
                sqlCom.Parameters.AddWithValue("@AdjustmentTypeId", row("AdjustmentTypeId"))
                sqlCom.Parameters.AddWithValue("@Name", CType(row("Name"), String).Trim)
                sqlCom.Parameters.AddWithValue("@AdjustmentApplicationModeId", row("AdjustmentApplicationModeId"))
                sqlCom.Parameters.AddWithValue("@Value", row("Value"))
                sqlCom.CommandText = sqlExpression
                sqlCom.ExecuteNonQuery()
                id = id + 1
            Next

            ' Si llego aca hasta aca todo salio bien y podemos hacer commit
            sqlTran.Commit()

            ' Obtenemos los datos para actualizar el DataTable
            dtProducts = GetHardgoodOrderLines(HardgoodOrderId)
            ' As in the other insert, a failed re-read after Commit returns False even though the
            ' data is already saved.
            success = True
        Catch ex As Exception
            ' Si llego aca hay que hacer rollback
            If sqlTran IsNot Nothing AndAlso sqlTran.Connection IsNot Nothing Then sqlTran.Rollback()
            success = False
        Finally
            cnWF.Close()
            If sqlTran IsNot Nothing Then sqlTran.Dispose()
            sqlCom.Dispose()
            cnWF.Dispose()
        End Try

        Return success
    End Function
#End Region

#End Region

#Region "Update"

    ''' <summary>
    ''' Logs field changes, updates the header, updates or inserts each line, and writes the change
    ''' log, all in one transaction. It returns False on any exception. Lines that are absent from
    ''' dtProducts are not touched. On success, dtProducts is replaced by the lines read back from
    ''' the database.
    ''' </summary>
    Public Function UpdateHardgoodOrder(ByVal HardgoodOrderId As Int32,
                                            ByVal VendorId As Int32,
                                            ByVal DueDate As String,
                                            ByVal Reference As String,
                                            ByVal Time As String,
                                            ByVal Comments As String,
                                            ByVal Vendor As String,
                                            ByVal CreatedBy As String,
                                            ByRef dtProducts As DataTable, ByVal InvoiceNumber As String, ByVal IsRequest As Boolean, ByVal CarrierId As Integer) As Boolean
        Dim sqlExpression As String
        Dim success As Boolean = False
        Dim cnWF As New SqlClient.SqlConnection(_connstring)
        Dim sqlCom As New SqlClient.SqlCommand
        Dim sqlTran As SqlClient.SqlTransaction
        ' FillHardgoodOrderChanges fills this array. It may stay Nothing, in which case no log
        ' rows are written.
        Dim updateChangesArr() As DataManagerProcurement.OrderChanges
        Dim changes As DataManagerProcurement.OrderChanges


        ' Obteniendo los cambios
        FillHardgoodOrderChanges(HardgoodOrderId, VendorId, DueDate, Reference, Time, Vendor, dtProducts, updateChangesArr)

        ' Validando los parametros para enviarlos como text al query
        FormatToSQL(DueDate)
        ' Formatting happens after the change list is built, so the log compares raw values rather
        ' than SQL literal text. CreatedBy is not formatted here because it is passed only as a
        ' parameter.
        FormatToSQL(Reference)
        FormatToSQL(Time)
        FormatToSQL(Comments)
        FormatToSQL(InvoiceNumber)

        ' Try para guardar el hardgood order y sus lineas
        Try
            cnWF.Open()
            sqlTran = cnWF.BeginTransaction()

            ' Sql Command Config
            sqlCom.Connection = cnWF
            sqlCom.CommandType = CommandType.Text
            sqlCom.Transaction = sqlTran

            ' Sql Command para el encabezado
            sqlExpression = "UPDATE tblHardgoodOrders SET "
            ' POId, CompanyId and creator fields are not changed by the update. A CarrierId of -1
            ' is stored as NULL, as on insert.
            sqlExpression &= "VendorId = " & VendorId.ToString & ","
            sqlExpression &= "DueDate = " & DueDate & ","
            sqlExpression &= "Reference = " & Reference & ","
            sqlExpression &= "TimeRequired = " & Time & ","
            sqlExpression &= "InvoiceNumber = " & InvoiceNumber & ","
            sqlExpression &= "Comments = " & Comments & ","
            If IsRequest Then
                sqlExpression &= "isRequest = 1 "
            Else
                sqlExpression &= "isRequest = 0 "
            End If
            sqlExpression &= ", CarrierId = " & IIf(CarrierId = -1, "NULL", CarrierId.ToString)
            sqlExpression &= " WHERE HardgoodOrderId = " & HardgoodOrderId.ToString
            sqlCom.CommandText = sqlExpression
            sqlCom.ExecuteNonQuery()


            ' A row with a POLineId updates that existing line. A row whose POLineId is DBNull is
            ' inserted as a new line of this order.
            For Each row As DataRow In dtProducts.Rows
                If Not row("POLineId") Is DBNull.Value Then

                    sqlExpression = "UPDATE tblHardgoodOrderLines SET"
                    ' The line is matched by POLineId alone, and HardgoodOrderId is set again, so
                    ' the line ends up belonging to this order.
                    sqlExpression &= " HardgoodOrderId = " & HardgoodOrderId.ToString
                    sqlExpression &= ", Type = @Type"
                    sqlExpression &= ", HardgoodId = @HardgoodId"
                    sqlExpression &= ", Name = @Name"
                    sqlExpression &= ", Boxes = @Boxes"
                    sqlExpression &= ", Pack = @Pack"
                    ' OrderId is not updated on existing lines; it is written only when a line is
                    ' inserted.
                    sqlExpression &= ", Cost = @Cost"
                    sqlExpression &= ", VendorCode = @VendorCode"
                    sqlExpression &= ", CustomerId = @CustomerId"
                    sqlExpression &= ", FOBLocationId = @FOBLocationId"
                    sqlExpression &= " WHERE POLineId = @POLineId"
                    sqlCom.Parameters.Clear()
                    sqlCom.Parameters.AddWithValue("@Type", CType(row("Type"), String).Trim)
                    sqlCom.Parameters.AddWithValue("@HardgoodId", row("HardgoodId"))
                    sqlCom.Parameters.AddWithValue("@Name", CType(row("Name"), String).Trim)
                    sqlCom.Parameters.AddWithValue("@Boxes", row("Boxes"))
                    sqlCom.Parameters.AddWithValue("@Pack", row("Pack"))
                    sqlCom.Parameters.AddWithValue("@Cost", row("Cost"))
                    If Not row("VendorCode") Is DBNull.Value Then
                        sqlCom.Parameters.AddWithValue("@VendorCode", CType(row("VendorCode"), String).Trim)
                    Else
                        sqlCom.Parameters.AddWithValue("@VendorCode", DBNull.Value)
                    End If
                    sqlCom.Parameters.AddWithValue("@CustomerId", row("CustomerId"))
                    If row("FOBLocationId") Is DBNull.Value OrElse row("FOBLocationId") = 0 Then
                        sqlCom.Parameters.AddWithValue("@FOBLocationId", DBNull.Value)
                    Else
                        sqlCom.Parameters.AddWithValue("@FOBLocationId", row("FOBLocationId"))
                    End If
                    sqlCom.Parameters.AddWithValue("@POLineId", row("POLineId"))
                Else

                    'In this code we are creating the sql command according we find a column with HardgoodOrderLinesIdentifier(Some read-only columns are getting updated,now with this code it won't)
                    Dim isHardgoodOrderLinesIdentifierColumnPresent As Boolean = False
                    ' A new line follows the same optional identifier rule as in
                    ' InsertHardgoodOrder.
                    If dtProducts.Columns.Contains("HardgoodOrderLinesIdentifier") Then
                        If Not row("HardgoodOrderLinesIdentifier") Is DBNull.Value Then
                            isHardgoodOrderLinesIdentifierColumnPresent = True
                        End If
                    End If


                    sqlExpression = "INSERT INTO tblHardgoodOrderLines "
                    sqlExpression &= "(HardgoodOrderId, Type, HardgoodId, Name"
                    sqlExpression &= ", Boxes, Pack, Cost, OrderId, CustomerId, VendorCode, FOBLocationId"
                    If (isHardgoodOrderLinesIdentifierColumnPresent) Then
                        sqlExpression &= ", HardgoodOrderLinesIdentifier"
                    End If
                    sqlExpression &= ") VALUES "
                    sqlExpression &= "(" & HardgoodOrderId.ToString
                    sqlExpression &= ", @Type, @HardgoodId, @Name, @Boxes, @Pack, @Cost, @OrderId, @CustomerId, @VendorCode, @FOBLocationId"
                    If (isHardgoodOrderLinesIdentifierColumnPresent) Then
                        sqlExpression &= ", @HardgoodOrderLinesIdentifier"
                    End If
                    sqlExpression &= ")"
                    sqlCom.Parameters.Clear()
                    sqlCom.Parameters.AddWithValue("@Type", CType(row("Type"), String).Trim)
                    sqlCom.Parameters.AddWithValue("@HardgoodId", row("HardgoodId"))
                    sqlCom.Parameters.AddWithValue("@Name", CType(row("Name"), String).Trim)
                    sqlCom.Parameters.AddWithValue("@Boxes", row("Boxes"))
                    sqlCom.Parameters.AddWithValue("@Pack", row("Pack"))
                    sqlCom.Parameters.AddWithValue("@Cost", row("Cost"))
                    sqlCom.Parameters.AddWithValue("@OrderId", row("OrderId"))
                    sqlCom.Parameters.AddWithValue("@CustomerId", row("CustomerId"))
                    If Not row("VendorCode") Is DBNull.Value Then
                        sqlCom.Parameters.AddWithValue("@VendorCode", CType(row("VendorCode"), String).Trim)
                    Else
                        sqlCom.Parameters.AddWithValue("@VendorCode", DBNull.Value)
                    End If
                    If row("FOBLocationId") Is DBNull.Value OrElse row("FOBLocationId") = 0 Then
                        sqlCom.Parameters.AddWithValue("@FOBLocationId", DBNull.Value)
                    Else
                        sqlCom.Parameters.AddWithValue("@FOBLocationId", row("FOBLocationId"))
                    End If
                    If (isHardgoodOrderLinesIdentifierColumnPresent) Then
                        sqlCom.Parameters.AddWithValue("@HardgoodOrderLinesIdentifier", row("HardgoodOrderLinesIdentifier").ToString())
                    End If
                End If
                ' Both branches share this execute. The text and parameters come from whichever
                ' branch ran.
                sqlCom.CommandText = sqlExpression
                sqlCom.ExecuteNonQuery()
            Next

            ' Saving changes
            If Not updateChangesArr Is Nothing Then
                ' Each change becomes one log row stamped with the server's GETDATE. ChangedBy is
                ' the CreatedBy argument, and an empty Product is stored as NULL.
                For Each changes In updateChangesArr
                    sqlExpression = "INSERT INTO tblHardgoodOrdersAndChanges (HardgoodOrderId, ChangedBy, "
                    sqlExpression &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                    sqlExpression &= HardgoodOrderId.ToString & ","
                    sqlExpression &= "@ChangedBy, @FieldName, @OldValue, @NewValue, @Product, "
                    sqlExpression &= "GETDATE()"
                    sqlExpression &= ")"
                    sqlCom.Parameters.Clear()
                    sqlCom.Parameters.AddWithValue("@ChangedBy", CreatedBy.ToString)
                    sqlCom.Parameters.AddWithValue("@FieldName", changes.FieldName)
                    sqlCom.Parameters.AddWithValue("@OldValue", changes.OldValue)
                    sqlCom.Parameters.AddWithValue("@NewValue", changes.NewValue)
                    If changes.Product <> "" Then
                        sqlCom.Parameters.AddWithValue("@Product", changes.Product)
                    Else
                        sqlCom.Parameters.AddWithValue("@Product", DBNull.Value)
                    End If

                    sqlCom.CommandText = sqlExpression
                    sqlCom.ExecuteNonQuery()
                Next
            End If

            ' Si llego aca hasta aca todo salio bien y podemos hacer commit
            sqlTran.Commit()

            ' Obtenemos los datos para actualizar el DataTable
            dtProducts = GetHardgoodOrderLinesNewCustomer(HardgoodOrderId)
            ' Success is reported only after the commit and the re-read have both completed.
            success = True
        Catch ex As Exception
            ' Si llego aca hay que hacer rollback
            If sqlTran IsNot Nothing AndAlso sqlTran.Connection IsNot Nothing Then sqlTran.Rollback()
            success = False
        Finally
            cnWF.Close()
            If sqlTran IsNot Nothing Then sqlTran.Dispose()
            sqlCom.Dispose()
            cnWF.Dispose()
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Pairs the two lists by index, so InvoiceNumber needs at least as many items as
    ''' HardgoodOrderId; extra invoice numbers are ignored. Unlike the save methods, this one rolls
    ''' back and rethrows on failure, so whenever it returns, it returns True. An empty list commits
    ''' an empty transaction.
    ''' </summary>
    Public Function UpdateHardgoodOrderInvoiceNumbers(ByVal HardgoodOrderId As List(Of Int32), ByVal InvoiceNumber As List(Of String)) As Boolean
        Dim cnWF As New SqlClient.SqlConnection(_connstring)
        Dim sqlCom As New SqlClient.SqlCommand
        Dim sqlTran As SqlClient.SqlTransaction
        Dim sqlExpression As String = ""

        Try
            cnWF.Open()
            sqlTran = cnWF.BeginTransaction()
            sqlCom.Connection = cnWF
            sqlCom.CommandType = CommandType.Text
            sqlCom.Transaction = sqlTran
            For i As Integer = 0 To HardgoodOrderId.Count - 1
                ' FormatSQLString returns literal text that is concatenated directly into the
                ' UPDATE.
                Dim newFormatedInvoiceNumber = FormatSQLString(InvoiceNumber(i))
                sqlExpression = " UPDATE tblHardgoodOrders SET InvoiceNumber = " & newFormatedInvoiceNumber & " WHERE HardgoodOrderId = " & HardgoodOrderId(i).ToString
                sqlCom.CommandText = sqlExpression
                sqlCom.ExecuteNonQuery()
            Next
            sqlTran.Commit()
        Catch ex As Exception
            ' All updates are undone together, and the caller receives the exception.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Throw ex
        Finally
            ' Closes and disposes the connection, command and transaction on every path.
            cnWF.Close()
            cnWF.Dispose()
            sqlCom.Dispose()
            If sqlTran IsNot Nothing Then sqlTran.Dispose()
        End Try

        Return True
    End Function
#End Region

#End Region


End Class

Imports JalriNo.Enums
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports System.Drawing
Imports System.Drawing.Bitmap
Imports JalriNo.DataAccess.SC.Datasets
Imports JalriNo.Edi.DataAccess
Imports JalriNo.Edi.BusinessEntities
Imports GenCode128
Imports System.Data.SqlClient
Imports JalriNo.Tools

Partial Public Class DataManagerProcurement
    Inherits DataManagerCommon

#Region "Product Orders"
    ''' <summary>
    ''' Creates a product purchase order and all its lines in one transaction and returns True only
    ''' when every statement succeeds. FlowerOrderId and POId are passed by reference and assigned
    ''' before anything is written, so the caller gets them back even when the save fails. On
    ''' success dtProducts is replaced with whatever GetProductOrderLines returns for the new order.
    ''' </summary>
    Public Function InsertProductOrder(ByRef FlowerOrderId As Integer, ByRef POId As Integer,
                                  ByVal CompanyId As Integer, ByVal VendorId As Integer,
                                  ByVal DueDate As String, ByVal Reference As String,
                                  ByVal Time As String, ByVal Comments As String,
                                  ByVal CreatedBy As String, ByVal ShipToId As Integer,
                                  ByRef dtProducts As DataTable) As Boolean
        Dim Res As Boolean = False
        Dim connection As New System.Data.SqlClient.SqlConnection(connString)
        Dim command As New System.Data.SqlClient.SqlCommand
        Dim transaction As System.Data.SqlClient.SqlTransaction

        Dim sql As String
        ' The timestamp comes from the application clock. Seconds are always written as 00, and
        ' the invariant culture keeps the text independent of the machine's regional settings.
        ' FormatToSQL is applied to it below, like the caller's strings.
        Dim DateOrdered As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)

        ' The new order's key comes from GetNextID over the whole of tblFlowerOrders. It is
        ' computed before the transaction opens.
        FlowerOrderId = GetNextID("tblFlowerOrders", "FlowerOrderId")

        'Set the POId
        DataManagerSettings.ConnString = Me.connString
        If DataManagerSettings.GetProcurementSettings()("PONumberCreationMode") = DataManagerSettings.PONumberCreationMode.DifferentConsecutive Then
            ' In DifferentConsecutive mode POId counts per company within tblFlowerOrders only.
            ' Product and flower orders share that table, so they draw from one sequence.
            POId = GetNextID("tblFlowerOrders", "POId", "CompanyId", CompanyId.ToString())
        ElseIf DataManagerSettings.GetProcurementSettings()("PONumberCreationMode") = DataManagerSettings.PONumberCreationMode.UniqueConsecutive Then
            ' In UniqueConsecutive mode flower/product orders and hard-good orders share one PO
            ' sequence per company, and the larger of the two next IDs wins. Example: a next
            ' hard-good POId of 120 and a next flower POId of 115 give POId 120; on a tie the
            ' flower value is taken. If the setting matches neither mode, POId keeps the value the
            ' caller passed in.
            Dim NextHardGoodPOId As Integer = GetNextID("tblHardgoodOrders", "POId", "CompanyId", CompanyId.ToString())
            Dim NextFlowerPOId As Integer = GetNextID("tblFlowerOrders", "POId", "CompanyId", CompanyId.ToString())
            POId = IIf(NextFlowerPOId >= NextHardGoodPOId, NextFlowerPOId, NextHardGoodPOId)
        End If

        ' These calls run before the Try. Their results are spliced into the statements below with
        ' no quotes added here, so whatever FormatToSQL leaves in each variable goes into the SQL
        ' text verbatim.
        FormatToSQL(DueDate)
        FormatToSQL(Reference)
        FormatToSQL(Time)
        FormatToSQL(Comments)
        FormatToSQL(DateOrdered)
        FormatToSQL(CreatedBy)

        Try
            ' Opening the connection and everything after it sit inside the Try. A failure in any
            ' statement rolls back the header and every line written so far, and the method
            ' returns False instead of throwing.
            connection.Open()
            'Enclose the additions in an SQL Transaction so any error generates a ROLLBACK
            transaction = connection.BeginTransaction
            ' The one command object is reused for every statement in this method. It must carry
            ' the transaction, because SqlClient refuses to run a command without it while a local
            ' transaction is pending on the connection.
            command.Connection = connection
            command.CommandType = CommandType.Text
            command.Transaction = transaction

            '1) Insert the flower order main data
            sql = "INSERT INTO tblFlowerOrders (FlowerOrderId, POId, CompanyId, VendorId"
            sql += ", DueDate, Reference, TimeRequired, Comments, DateCreated, POType, CreatedBy, ShipToId) VALUES ("
            sql += FlowerOrderId.ToString() & ","
            sql += POId.ToString() & ","
            sql += CompanyId.ToString() & ","
            sql += VendorId.ToString() & ","
            sql += DueDate & ","
            sql += Reference & ","
            sql += Time & ","
            sql += Comments & ","
            sql += DateOrdered & ","
            ' POType 1 marks the header as a product order. InsertFlowerOrder writes 0 into the
            ' same column of the same table.
            sql += "1,"
            sql += CreatedBy & ","

            ' A ShipToId of -1 means no ship-to and is stored as NULL.
            If ShipToId = -1 Then
                sql += "NULL"
            Else
                sql += ShipToId.ToString()
            End If

            sql += ")"
            command.CommandText = sql
            ' The header row must exist before the lines that carry its FlowerOrderId are
            ' inserted.
            command.ExecuteNonQuery()


            '2) Insert the flower order records
            For Each drProduct As DataRow In dtProducts.Rows
                ' Numeric columns are taken from the row with CStr and written straight into the
                ' text, so a DBNull in any of them makes CStr throw and rolls back the whole
                ' order. Only Name and BoxCode travel as parameters, trimmed of surrounding
                ' spaces.
                sql = "INSERT INTO tblProductOrderLines "
                sql += "(FlowerOrderId, RecipeId, ProductId, Name, IsCombo, BoxCode, Boxes"
                sql += ", Pack, Stems, Cost, FarmSubLineId, OrderId, CustomerId) VALUES "
                sql += "(" & FlowerOrderId.ToString()
                sql += "," & CStr(drProduct("RecipeId"))
                sql += "," & CStr(drProduct("ProductId"))
                sql += ",@Name"
                sql += "," & CStr(drProduct("IsCombo"))
                sql += ",@BoxCode"
                sql += "," & CStr(drProduct("Boxes"))
                sql += "," & CStr(drProduct("Pack"))
                sql += "," & CStr(drProduct("Stems"))
                sql += "," & CStr(drProduct("Cost"))

                ' FarmSubLineId, OrderId and CustomerId are optional. A DBNull in the row becomes
                ' SQL NULL; any other value is written as its CStr text.
                If drProduct("FarmSubLineId") IsNot DBNull.Value Then
                    sql += "," & CStr(drProduct("FarmSubLineId"))
                Else
                    sql += ",NULL"
                End If

                If drProduct("OrderId") IsNot DBNull.Value Then
                    sql += "," & CStr(drProduct("OrderId"))
                Else
                    sql += ",NULL"
                End If

                If drProduct("CustomerId") IsNot DBNull.Value Then
                    sql += "," & CStr(drProduct("CustomerId"))
                Else
                    sql += ",NULL"
                End If

                sql += ")"
                command.CommandText = sql
                ' The command is reused, so its parameters are cleared on every pass. Otherwise
                ' @Name and @BoxCode would be added a second time for the next line.
                command.Parameters.Clear()
                command.Parameters.AddWithValue("@Name", CStr(drProduct("Name")).Trim())
                command.Parameters.AddWithValue("@BoxCode", CStr(drProduct("BoxCode")).Trim())
                command.ExecuteNonQuery()

                ' IsCombo is used directly as a condition, so it must convert to Boolean. A combo
                ' line stamps LastDateBought in tblCombos and any other line stamps it in
                ' tblRecipes, keyed in both cases by the row's RecipeId.
                If drProduct("IsCombo") Then
                    sql = "UPDATE tblCombos SET "
                    sql += " LastDateBought = GETDATE() "
                    sql += " WHERE ComboId = " & CStr(drProduct("RecipeId"))
                    command.CommandText = sql
                    command.ExecuteNonQuery()

                    'Update StemsPerBunch and Pack
                    sql = " UPDATE tblProductOrderLines SET "
                    ' For a combo, StemsPerBunch is the quantity-weighted average of stems over
                    ' the combo's recipes: SUM(Quantity * Stems) / SUM(Quantity). Both sums are
                    ' cast to Float, so the division is not an integer division. Example: 2
                    ' bunches of a 10-stem recipe and 1 bunch of a 25-stem recipe give (20 + 25) /
                    ' 3 = 15.
                    sql += " StemsPerBunch = "
                    sql += " CAST((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems "
                    sql += " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
                    sql += " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                    sql += " WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) / "
                    sql += " CAST((SELECT SUM(tblComboRecipes.Quantity) AS Pack "
                    sql += " FROM tblComboRecipes WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) "
                    ' @@IDENTITY is the last identity value generated in this session, which is
                    ' how this UPDATE finds the line inserted a few statements above. It must stay
                    ' after that INSERT.
                    sql += " WHERE POLineId = @@IDENTITY"
                    command.CommandText = sql
                    command.ExecuteNonQuery()
                Else
                    sql = "UPDATE tblRecipes SET "
                    sql += " LastDateBought = GETDATE() "
                    sql += " WHERE RecipeId = " & CStr(drProduct("RecipeId"))
                    command.CommandText = sql
                    command.ExecuteNonQuery()

                    'Update StemsPerBunch
                    sql = " UPDATE tblProductOrderLines SET "
                    ' For a single recipe, StemsPerBunch is the sum of Stems over the
                    ' flower-recipe rows joined to it. If no rows match, SUM yields NULL and the
                    ' column is set to NULL.
                    sql += " StemsPerBunch = ("
                    sql += " SELECT SUM(tblFlowerRecipes.Stems) AS Stems "
                    sql += " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                    sql += " WHERE RecipeId = tblProductOrderLines.RecipeId) "
                    sql += " WHERE POLineId = @@IDENTITY"
                    command.CommandText = sql
                    command.ExecuteNonQuery()
                End If
            Next

            'The SQL Server functions were completed successfully
            '3) Commit changes and end the transaction
            transaction.Commit()

            'Reload the product list
            dtProducts = GetProductOrderLines(FlowerOrderId)

            '4) Success
            Res = True

        Catch
            '4) ERROR
            ' The SQL Server functions were unsuccessful
            ' Rollback changes
            If transaction IsNot Nothing Then transaction.Rollback()
            ' Any exception ends here and is swallowed, so the caller only sees False.
            ' FlowerOrderId and POId keep the values assigned before the Try.
            Res = False
        Finally
            ' The connection, transaction and command are released on every path, whether the save
            ' succeeded or failed.
            connection.Close()
            If transaction IsNot Nothing Then transaction.Dispose()
            command.Dispose()
            connection.Dispose()
        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Saves edits to an existing product order in one transaction: it rewrites the header, updates
    ''' or inserts each line, and logs the field changes. Unlike the insert, the key is passed by
    ''' value, and POId, CompanyId and CreatedDate are not touched. On success dtProducts is
    ''' reloaded from the database.
    ''' </summary>
    Public Function UpdateProductOrder(ByVal FlowerOrderId As Integer, ByVal VendorId As Integer,
                                  ByVal DueDate As String, ByVal Reference As String,
                                  ByVal Time As String, ByVal Comments As String,
                                  ByVal Vendor As String, ByVal CreatedBy As String,
                                  ByVal ShipToId As Integer, ByRef dtProducts As DataTable) As Boolean
        Dim Res As Boolean = False
        Dim connection As New System.Data.SqlClient.SqlConnection(connString)
        Dim command As New System.Data.SqlClient.SqlCommand
        Dim transaction As System.Data.SqlClient.SqlTransaction

        Dim sql As String
        Dim dr As DataRow
        Dim changes As OrderChanges()
        Dim oc As OrderChanges
        ' The log timestamp is built once per call, so every change row written here carries the
        ' same LogDate, taken from the application clock with seconds set to 00.
        Dim DateChanged As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)

        'Get the list of changes
        FillProductOrderChanges(FlowerOrderId, VendorId, DueDate, Reference,
                Time, Vendor, ShipToId, dtProducts, changes)

        ' FillProductOrderChanges runs before FormatToSQL, so it compares the caller's raw values.
        ' Comments is not among the values handed to it, so it has no new Comments to compare.
        ' CreatedBy is never formatted in this method; it is only sent as the @ChangedBy
        ' parameter.
        FormatToSQL(DueDate)
        FormatToSQL(Reference)
        FormatToSQL(Time)
        FormatToSQL(Comments)

        Try
            connection.Open()
            'Enclose the additions in an SQL Transaction so any error generates a ROLLBACK
            transaction = connection.BeginTransaction
            command.Connection = connection
            command.CommandType = CommandType.Text
            command.Transaction = transaction

            '1) Update the flower order main data
            sql = "UPDATE tblFlowerOrders SET "
            ' Only the editable header fields are rewritten. ShipToId follows the same rule as on
            ' insert: -1 is stored as NULL.
            sql += "VendorId = " & VendorId.ToString() & ","
            sql += "DueDate = " & DueDate & ","
            sql += "Reference = " & Reference & ","
            sql += "TimeRequired = " & Time & ","
            sql += "Comments = " & Comments & ","

            If ShipToId = -1 Then
                sql += "ShipToId = NULL"
            Else
                sql += "ShipToId = " & ShipToId.ToString()
            End If

            sql += " WHERE FlowerOrderId = " & FlowerOrderId.ToString()
            command.CommandText = sql
            command.ExecuteNonQuery()

            '2) Insert/Update the order lines
            For Each dr In dtProducts.Rows
                ' Parameters are cleared at the top of each pass, before either branch adds its
                ' own, because the same command carries every statement.
                command.Parameters.Clear()
                'If the POLineId is stored then the record is an UPDATE
                If dr("POLineId") IsNot DBNull.Value Then
                    'If the record exists -> UPDATE
                    sql = "UPDATE tblProductOrderLines SET"
                    ' A line that already has a POLineId only has BoxCode, Boxes, Pack and Cost
                    ' rewritten; its recipe, product, name and stems stay as stored. This loop
                    ' only inserts or updates, so lines absent from dtProducts stay in the table
                    ' untouched.
                    sql += " BoxCode = @BoxCode"
                    sql += ", Boxes = " & CStr(dr("Boxes"))
                    sql += ", Pack = " & CStr(dr("Pack"))
                    sql += ", Cost = " & CStr(dr("Cost"))
                    sql += " WHERE POLineId = " & CStr(dr("POLineId"))
                    command.Parameters.AddWithValue("@BoxCode", CStr(dr("BoxCode")).Trim())
                Else
                    ' A row without a POLineId is new and is inserted with the same columns and
                    ' NULL rules as in InsertProductOrder.
                    sql = "INSERT INTO tblProductOrderLines "
                    sql += "(FlowerOrderId, RecipeId, ProductId, Name, IsCombo, BoxCode, Boxes"
                    sql += ", Pack, Stems, Cost, FarmSubLineId, OrderId, CustomerId) VALUES "
                    sql += "(" & FlowerOrderId.ToString()
                    sql += "," & CStr(dr("RecipeId"))
                    sql += "," & CStr(dr("ProductId"))
                    sql += ",@Name"
                    sql += "," & CStr(dr("IsCombo"))
                    sql += ",@BoxCode"
                    sql += "," & CStr(dr("Boxes"))
                    sql += "," & CStr(dr("Pack"))
                    sql += "," & CStr(dr("Stems"))
                    sql += "," & CStr(dr("Cost"))

                    If dr("FarmSubLineId") IsNot DBNull.Value Then
                        sql += "," & CStr(dr("FarmSubLineId"))
                    Else
                        sql += ",NULL"
                    End If

                    If dr("OrderId") IsNot DBNull.Value Then
                        sql += "," & CStr(dr("OrderId"))
                    Else
                        sql += ",NULL"
                    End If

                    If dr("CustomerId") IsNot DBNull.Value Then
                        sql += "," & CStr(dr("CustomerId"))
                    Else
                        sql += ",NULL"
                    End If

                    sql += ")"
                    command.Parameters.AddWithValue("@Name", CStr(dr("Name")).Trim())
                    command.Parameters.AddWithValue("@BoxCode", CStr(dr("BoxCode")).Trim())
                End If

                command.CommandText = sql
                command.ExecuteNonQuery()

                ' The LastDateBought stamp and the StemsPerBunch recalculation run for updated
                ' lines as well as new ones, so each save of the order moves LastDateBought
                ' forward for every recipe or combo on it.
                If dr("IsCombo") Then
                    sql = "UPDATE tblCombos SET "
                    sql += " LastDateBought = GETDATE() "
                    sql += " WHERE ComboId = " & CStr(dr("RecipeId"))
                    command.CommandText = sql
                    command.ExecuteNonQuery()

                    'Update StemsPerBunch and Pack
                    sql = " UPDATE tblProductOrderLines SET "
                    sql += " StemsPerBunch = "
                    sql += " CAST((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems "
                    sql += " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
                    sql += " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                    sql += " WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) / "
                    sql += " CAST((SELECT SUM(tblComboRecipes.Quantity) AS Pack "
                    sql += " FROM tblComboRecipes WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) "
                    ' An existing line is targeted by its own POLineId. Only a freshly inserted
                    ' line relies on @@IDENTITY, which is why that case must directly follow its
                    ' INSERT.
                    sql += " WHERE POLineId = " & If(dr("POLineId") IsNot DBNull.Value, CStr(dr("POLineId")), "@@IDENTITY")
                    command.CommandText = sql
                    command.ExecuteNonQuery()
                Else
                    sql = "UPDATE tblRecipes SET "
                    sql += " LastDateBought = GETDATE() "
                    sql += " WHERE RecipeId = " & CStr(dr("RecipeId"))
                    command.CommandText = sql
                    command.ExecuteNonQuery()

                    'Update StemsPerBunch
                    sql = " UPDATE tblProductOrderLines SET "
                    sql += " StemsPerBunch = ("
                    sql += " SELECT SUM(tblFlowerRecipes.Stems) AS Stems "
                    sql += " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                    sql += " WHERE RecipeId = tblProductOrderLines.RecipeId) "
                    sql += " WHERE POLineId = " & If(dr("POLineId") IsNot DBNull.Value, CStr(dr("POLineId")), "@@IDENTITY")
                    command.CommandText = sql
                    command.ExecuteNonQuery()
                End If
            Next

            'Save the changes in the log
            'IF changes IS NOT NULL
            If Not changes Is Nothing Then
                ' One log row is written per entry in changes, inside the same transaction. The
                ' log is therefore rolled back together with the edits it describes. When changes
                ' was left as Nothing, no rows are logged.
                For Each oc In changes
                    sql = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, "
                    sql += "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                    sql += FlowerOrderId.ToString() & ","
                    sql += "@ChangedBy,"
                    sql += "@FieldName,"
                    sql += "@OldValue,"
                    sql += "@NewValue,"
                    ' In Visual Basic, comparing Nothing with "" counts as equal, so both an empty
                    ' and a missing Product are stored as NULL. No @Product parameter is added in
                    ' that case, which keeps the SQL text and the parameter list in step.
                    If oc.Product <> "" Then
                        sql += "@Product,"
                    Else
                        sql += "NULL,"
                    End If
                    ' DateChanged is inlined as a quoted literal. Its fixed format holds only
                    ' digits, dashes, colons and a T, so it needs no parameter.
                    sql += "'" & DateChanged.ToString() & "'"
                    sql += ")"

                    command.CommandText = sql
                    command.Parameters.Clear()
                    command.Parameters.AddWithValue("@ChangedBy", CreatedBy.ToString())
                    ' A Nothing FieldName, OldValue or NewValue is sent as an empty string rather
                    ' than as Nothing, so each parameter always has a value.
                    command.Parameters.AddWithValue("@FieldName", If(oc.FieldName, ""))
                    command.Parameters.AddWithValue("@OldValue", If(oc.OldValue, ""))
                    command.Parameters.AddWithValue("@NewValue", If(oc.NewValue, ""))
                    If oc.Product <> "" Then
                        command.Parameters.AddWithValue("@Product", oc.Product)
                    End If
                    command.ExecuteNonQuery()
                Next
            End If


            'The SQL Server functions were completed successfully
            '4) Commit changes and end the transaction
            transaction.Commit()

            'Reload the product list
            dtProducts = GetProductOrderLines(FlowerOrderId)

            '5) Success
            Res = True

        Catch ex As Exception
            ' The SQL Server functions were unsuccessful
            ' Rollback changes
            If transaction IsNot Nothing Then transaction.Rollback()
            ' The exception is caught and dropped after the rollback. Only the False result
            ' reaches the caller.
            Res = False
        Finally
            connection.Close()
            If transaction IsNot Nothing Then transaction.Dispose()
            command.Dispose()
            connection.Dispose()
        End Try

        Return Res
    End Function
#End Region

#Region "Flower Orders"

    ''' <summary>
    ''' Creates a flower order the same way InsertProductOrder creates a product order, with these
    ''' differences: the lines describe flowers by type, grade, color and variety in
    ''' tblFlowerOrderLines; the header has no ShipToId and gets POType 0; and no LastDateBought or
    ''' StemsPerBunch updates follow the lines.
    ''' </summary>
    Public Function InsertFlowerOrder(ByRef FlowerOrderId As Integer, ByRef POId As Integer,
                                      ByVal CompanyId As Integer, ByVal VendorId As Integer,
                                      ByVal DueDate As String, ByVal Reference As String,
                                      ByVal Time As String, ByVal Comments As String,
                                      ByVal CreatedBy As String, ByRef dtProducts As DataTable) As Boolean
        Dim Res As Boolean = False
        Dim connection As New System.Data.SqlClient.SqlConnection(connString)
        Dim command As New System.Data.SqlClient.SqlCommand
        Dim transaction As System.Data.SqlClient.SqlTransaction

        Dim sql As String
        Dim DateOrdered As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)

        FlowerOrderId = GetNextID("tblFlowerOrders", "FlowerOrderId")

        'Set the POId
        DataManagerSettings.ConnString = Me.connString
        ' The same PONumberCreationMode rules apply as for product orders, so flower and product
        ' orders of one company draw POIds from one counter.
        If DataManagerSettings.GetProcurementSettings()("PONumberCreationMode") = DataManagerSettings.PONumberCreationMode.DifferentConsecutive Then
            POId = GetNextID("tblFlowerOrders", "POId", "CompanyId", CompanyId.ToString())
        ElseIf DataManagerSettings.GetProcurementSettings()("PONumberCreationMode") = DataManagerSettings.PONumberCreationMode.UniqueConsecutive Then
            Dim NextHardGoodPOId As Integer = GetNextID("tblHardgoodOrders", "POId", "CompanyId", CompanyId.ToString())
            Dim NextFlowerPOId As Integer = GetNextID("tblFlowerOrders", "POId", "CompanyId", CompanyId.ToString())
            POId = IIf(NextFlowerPOId >= NextHardGoodPOId, NextFlowerPOId, NextHardGoodPOId)
        End If

        FormatToSQL(DueDate)
        FormatToSQL(Reference)
        FormatToSQL(Time)
        FormatToSQL(Comments)
        FormatToSQL(DateOrdered)
        FormatToSQL(CreatedBy)

        Try
            connection.Open()
            'Enclose the additions in an SQL Transaction so any error generates a ROLLBACK
            transaction = connection.BeginTransaction
            command.Connection = connection
            command.CommandType = CommandType.Text
            command.Transaction = transaction

            '1) Insert the flower order main data
            sql = "INSERT INTO tblFlowerOrders (FlowerOrderId, POId, CompanyId, VendorId"
            sql += ", DueDate, Reference, TimeRequired, Comments, DateCreated, POType, CreatedBy) VALUES ("
            sql += FlowerOrderId.ToString() & ","
            sql += POId.ToString() & ","
            sql += CompanyId.ToString() & ","
            sql += VendorId.ToString() & ","
            sql += DueDate & ","
            sql += Reference & ","
            sql += Time & ","
            sql += Comments & ","
            sql += DateOrdered & ","
            ' POType 0 marks a flower order in the header table shared with product orders.
            sql += "0,"
            sql += CreatedBy
            sql += ")"
            command.CommandText = sql
            command.ExecuteNonQuery()


            '2) Insert the flower order records
            For Each drProduct As DataRow In dtProducts.Rows
                ' Every row must hold TypeId, GradeId, ColorId, VarietyId, Boxes, Pack, Stems and
                ' Cost. CStr of a DBNull throws, which rolls back the whole order. Only OrderId
                ' and CustomerId may be DBNull; they become NULL.
                sql = "INSERT INTO tblFlowerOrderLines "
                sql += "(FlowerOrderId, TypeId, GradeId, ColorId, VarietyId"
                sql += ", BoxCode, Boxes, Pack, Stems, Cost, OrderId, CustomerId) VALUES "
                sql += "(" & FlowerOrderId.ToString()
                sql += "," & CStr(drProduct("TypeId"))
                sql += "," & CStr(drProduct("GradeId"))
                sql += "," & CStr(drProduct("ColorId"))
                sql += "," & CStr(drProduct("VarietyId"))
                sql += ",@BoxCode"
                sql += "," & CStr(drProduct("Boxes"))
                sql += "," & CStr(drProduct("Pack"))
                sql += "," & CStr(drProduct("Stems"))
                sql += "," & CStr(drProduct("Cost"))
                If drProduct("OrderId") IsNot DBNull.Value Then
                    sql += "," & CStr(drProduct("OrderId"))
                Else
                    sql += ",NULL"
                End If

                If drProduct("CustomerId") IsNot DBNull.Value Then
                    sql += "," & CStr(drProduct("CustomerId"))
                Else
                    sql += ",NULL"
                End If

                sql += ")"
                command.CommandText = sql
                command.Parameters.Clear()
                ' BoxCode is passed as it stands, without the Trim the product-order methods
                ' apply.
                command.Parameters.AddWithValue("@BoxCode", CStr(drProduct("BoxCode")))
                command.ExecuteNonQuery()
            Next

            'The SQL Server functions were completed successfully
            '3) Commit changes and end the transaction
            transaction.Commit()

            'Reload the product list
            dtProducts = GetFlowerOrderLines(FlowerOrderId)

            '4) Success
            Res = True

        Catch ex As Exception
            '4) ERROR
            ' The SQL Server functions were unsuccessful
            ' Rollback changes
            If transaction IsNot Nothing Then transaction.Rollback()
            ' As in the other methods, the exception is discarded after the rollback, and the
            ' caller only sees False.
            Res = False
        Finally
            connection.Close()
            If transaction IsNot Nothing Then transaction.Dispose()
            command.Dispose()
            connection.Dispose()
        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Saves edits to an existing flower order in one transaction: it rewrites the header, updates
    ''' or inserts each line, and logs changes. There is no ShipToId here, and the header's POId,
    ''' CompanyId and POType are left as stored. On success dtProducts is reloaded from the
    ''' database.
    ''' </summary>
    Public Function UpdateFlowerOrder(ByVal FlowerOrderId As Integer, ByVal VendorId As Integer,
                                      ByVal DueDate As String, ByVal Reference As String,
                                      ByVal Time As String, ByVal Comments As String,
                                      ByVal Vendor As String, ByVal CreatedBy As String,
                                      ByRef dtProducts As DataTable) As Boolean
        Dim Res As Boolean = False
        Dim connection As New System.Data.SqlClient.SqlConnection(connString)
        Dim command As New System.Data.SqlClient.SqlCommand
        Dim transaction As System.Data.SqlClient.SqlTransaction

        Dim sql As String
        Dim dr As DataRow
        Dim changes As OrderChanges()
        Dim oc As OrderChanges


        'Get the list of changes
        FillFlowerOrderChanges(FlowerOrderId, VendorId, DueDate,
                Reference, Time, Vendor, dtProducts, changes)

        ' FillFlowerOrderChanges has already run on the raw values; only the copies used in the
        ' SQL below are formatted. CreatedBy goes only into the @ChangedBy parameter.
        FormatToSQL(DueDate)
        FormatToSQL(Reference)
        FormatToSQL(Time)
        FormatToSQL(Comments)

        Try
            connection.Open()
            'Enclose the additions in an SQL Transaction so any error generates a ROLLBACK
            transaction = connection.BeginTransaction
            command.Connection = connection
            command.CommandType = CommandType.Text
            command.Transaction = transaction

            '1) Update the flower order main data
            sql = "UPDATE tblFlowerOrders SET "
            ' Only VendorId, DueDate, Reference, TimeRequired and Comments are rewritten on the
            ' header.
            sql += "VendorId = " & VendorId.ToString() & ","
            sql += "DueDate = " & DueDate & ","
            sql += "Reference = " & Reference & ","
            sql += "TimeRequired = " & Time & ","
            sql += "Comments = " & Comments
            sql += " WHERE FlowerOrderId = " & FlowerOrderId.ToString()
            command.CommandText = sql
            command.ExecuteNonQuery()

            '2) Insert/Update the order lines
            For Each dr In dtProducts.Rows
                'If the POLineId is stored then the record is an UPDATE
                If dr("POLineId") IsNot DBNull.Value Then
                    'If the record exists -> UPDATE
                    sql = "UPDATE tblFlowerOrderLines SET"
                    ' An existing flower line has all its descriptive and quantity columns
                    ' rewritten, and FlowerOrderId is set to this order. OrderId and CustomerId
                    ' keep their stored values. No line is deleted, whatever is missing from
                    ' dtProducts.
                    sql += " FlowerOrderId = " & FlowerOrderId.ToString()
                    sql += ", TypeId = " & CStr(dr("TypeId"))
                    sql += ", GradeId = " & CStr(dr("GradeId"))
                    sql += ", ColorId = " & CStr(dr("ColorId"))
                    sql += ", VarietyId = " & CStr(dr("VarietyId"))
                    sql += ", BoxCode = @BoxCode"
                    sql += ", Boxes = " & CStr(dr("Boxes"))
                    sql += ", Pack = " & CStr(dr("Pack"))
                    sql += ", Stems = " & CStr(dr("Stems"))
                    sql += ", Cost = " & CStr(dr("Cost"))
                    sql += " WHERE POLineId = " & CStr(dr("POLineId"))
                Else
                    ' A row with no POLineId is new and is inserted with the same column list as
                    ' in InsertFlowerOrder.
                    sql = "INSERT INTO tblFlowerOrderLines "
                    sql += "(FlowerOrderId, TypeId, GradeId, ColorId, VarietyId"
                    sql += ", BoxCode, Boxes, Pack, Stems, Cost, OrderId, CustomerId) VALUES "
                    sql += "(" & FlowerOrderId.ToString()
                    sql += "," & CStr(dr("TypeId"))
                    sql += "," & CStr(dr("GradeId"))
                    sql += "," & CStr(dr("ColorId"))
                    sql += "," & CStr(dr("VarietyId"))
                    sql += ",@BoxCode"
                    sql += "," & CStr(dr("Boxes"))
                    sql += "," & CStr(dr("Pack"))
                    sql += "," & CStr(dr("Stems"))
                    sql += "," & CStr(dr("Cost"))
                    If dr("OrderId") IsNot DBNull.Value Then
                        sql += "," & CStr(dr("OrderId"))
                    Else
                        sql += ",NULL"
                    End If

                    If dr("CustomerId") IsNot DBNull.Value Then
                        sql += "," & CStr(dr("CustomerId"))
                    Else
                        sql += ",NULL"
                    End If

                    sql += ")"
                End If

                ' Both branches share this tail: the parameters are cleared and one untrimmed
                ' @BoxCode is added per row before the statement runs.
                command.CommandText = sql
                command.Parameters.Clear()
                command.Parameters.AddWithValue("@BoxCode", CStr(dr("BoxCode")))
                command.ExecuteNonQuery()
            Next

            'Save the changes in the log
            'IF changes IS NOT NULL
            If Not changes Is Nothing Then
                ' As in UpdateProductOrder, each change becomes one row in
                ' tblFlowerOrdersAndChanges, written inside the transaction, so the log is rolled
                ' back together with the edits.
                For Each oc In changes
                    sql = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, "
                    sql += "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                    sql += FlowerOrderId.ToString() & ","
                    sql += "@ChangedBy,"
                    sql += "@FieldName,"
                    sql += "@OldValue,"
                    sql += "@NewValue,"
                    If oc.Product <> "" Then
                        sql += "@Product,"
                    Else
                        sql += "NULL,"
                    End If
                    ' Here LogDate comes from the database server's clock through GETDATE(),
                    ' evaluated per row. UpdateProductOrder instead writes one application-side
                    ' timestamp with seconds set to 00.
                    sql += "GETDATE()"
                    sql += ")"

                    command.CommandText = sql
                    command.Parameters.Clear()
                    command.Parameters.AddWithValue("@ChangedBy", CreatedBy.ToString())
                    command.Parameters.AddWithValue("@FieldName", If(oc.FieldName, ""))
                    command.Parameters.AddWithValue("@OldValue", If(oc.OldValue, ""))
                    command.Parameters.AddWithValue("@NewValue", If(oc.NewValue, ""))
                    If oc.Product <> "" Then
                        command.Parameters.AddWithValue("@Product", oc.Product)
                    End If
                    command.ExecuteNonQuery()
                Next
            End If


            'The SQL Server functions were completed successfully
            '4) Commit changes and end the transaction
            transaction.Commit()

            'Reload the product list
            dtProducts = GetFlowerOrderLines(FlowerOrderId)

            '5) Success
            Res = True

        Catch
            ' The SQL Server functions were unsuccessful
            ' Rollback changes
            If transaction IsNot Nothing Then transaction.Rollback()
            ' A failure anywhere, including in the change log, rolls back the header and line
            ' edits as well, and the method returns False.
            Res = False
        Finally
            connection.Close()
            If transaction IsNot Nothing Then transaction.Dispose()
            command.Dispose()
            connection.Dispose()
        End Try

        Return Res
    End Function
#End Region

End Class

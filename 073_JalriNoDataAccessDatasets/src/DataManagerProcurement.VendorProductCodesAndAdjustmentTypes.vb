Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities

Partial Public Class DataManagerProcurement
    Inherits DataManagerCommon


#Region "Hardgood Orders"

    ''' <summary>
    ''' Saves an edited hardgood order in one transaction. It updates the header row, then updates
    ''' or inserts each product line, writes one history row per detected change, updates or inserts
    ''' each adjustment, and finally calls SaveCostToPay on the same command. It returns True once
    ''' the transaction commits. On success dtProducts is replaced by a fresh read of the stored
    ''' lines, so new rows come back with their database ids. dtAdjustments is passed ByRef but is
    ''' only read here.
    ''' </summary>
    Public Function UpdateHardgoodOrder(ByVal HardgoodOrderId As Integer, _
                                        ByVal VendorId As Integer, _
                                        ByVal DueDate As String, _
                                        ByVal Reference As String, _
                                        ByVal Time As String, _
                                        ByVal Comments As String, _
                                        ByVal Vendor As String, _
                                        ByVal CreatedBy As String, _
                                        ByRef dtProducts As DataTable, _
                                        ByRef dtAdjustments As DataTable, _
                                        ByVal AdjustmentCost As Double, _
                                        ByVal fixedCharges As Double, _
                                        ByVal VariableCharges As Double, _
                                        ByVal POType As Integer) As Boolean


        ' OK is the success flag. It also decides in the Catch block whether a rollback is still
        ' allowed, since it turns True only after Commit.
        Dim OK As Boolean = False
        Dim dbConnection As New SqlConnection(ConnectionStr)
        Dim dbCommand As New SqlCommand
        Dim dbTransaction As SqlTransaction = Nothing
        Dim SQLStr As String
        Dim req As DataRow
        ' Filled by FillHardgoodOrderChanges and read later, after the lines are saved, to write
        ' the audit rows.
        Dim arChanges() As OrderChanges

        ' Runs before the FormatToSQL calls, so it receives the values exactly as the caller
        ' passed them, not the SQL-formatted text.
        FillHardgoodOrderChanges(HardgoodOrderId, VendorId, DueDate, Reference, _
                                 Time, Vendor, dtProducts, dtAdjustments, _
                                 AdjustmentCost, arChanges)
        ' These four strings are concatenated unquoted into the UPDATE below. They are used as
        ' they stand after these calls, so the calls must stay before the SQL is built. Vendor and
        ' CreatedBy are not formatted here; CreatedBy reaches SQL only as a parameter.
        FormatToSQL(DueDate)
        FormatToSQL(Reference)
        FormatToSQL(Time)
        FormatToSQL(Comments)
        Try
            dbConnection.Open()
            ' Every statement below, including the ones issued by SaveCostToPay, runs through this
            ' transaction. A failure at any step therefore leaves the header, lines, history and
            ' adjustments all unchanged.
            dbTransaction = dbConnection.BeginTransaction
            '*************************************************
            'UPDATE TABLE tblHardgoodOrders
            '*************************************************
            dbCommand.Connection = dbConnection
            ' One SqlCommand is reused for every statement in the method. Only CommandText and
            ' Parameters change from step to step; the connection and transaction stay the same.
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            SQLStr = "UPDATE tblHardgoodOrders SET "
            SQLStr = SQLStr & "VendorId = " & VendorId.ToString & ","
            SQLStr = SQLStr & "DueDate = " & DueDate & ","
            SQLStr = SQLStr & "Reference = " & Reference & ","
            SQLStr = SQLStr & "TimeRequired = " & Time & ","
            SQLStr = SQLStr & "Comments = " & Comments & ","
            ' The invariant culture keeps a dot as the decimal separator in the SQL literal. For
            ' example, 12.5 is written as 12.5 rather than 12,5, which SQL would read as two
            ' values.
            SQLStr = SQLStr & "FixedCharges = " & fixedCharges.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            SQLStr = SQLStr & "VariableCharges = " & VariableCharges.ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' The header is matched only by HardgoodOrderId. An id with no row updates nothing,
            ' and the method still goes on to the lines.
            SQLStr = SQLStr & " WHERE HardgoodOrderId = " & HardgoodOrderId.ToString
            dbCommand.CommandText = SQLStr
            dbCommand.ExecuteNonQuery()
            '*************************************************
            'UPDATE OR INSERT RECORDS IN TABLE 
            'tblHardgoodOrderLines
            '*************************************************
            For Each req In dtProducts.Rows
                ' The command is shared across rows. Without this clear, the second row would add
                ' @Type and @Name a second time, and the duplicate parameter names would make the
                ' command fail.
                dbCommand.Parameters.Clear()
                ' A row with a POLineId already exists in tblHardgoodOrderLines and is updated in
                ' place. A row whose POLineId is DBNull is new and is inserted.
                If req("POLineId") IsNot DBNull.Value Then
                    SQLStr = "UPDATE tblHardgoodOrderLines SET"
                    SQLStr = SQLStr & " HardgoodOrderId = " & HardgoodOrderId.ToString
                    SQLStr = SQLStr & ", Type = @Type"
                    dbCommand.Parameters.AddWithValue("@Type", CStr(req("Type")).Trim)
                    ' HardgoodId, Boxes and Pack are written straight from the row as numeric
                    ' text. Only the text columns Type, Name and VendorCode go through parameters,
                    ' trimmed of surrounding spaces.
                    SQLStr = SQLStr & ", HardgoodId = " & CStr(req("HardgoodId"))
                    SQLStr = SQLStr & ", Name = @Name"
                    dbCommand.Parameters.AddWithValue("@Name", CStr(req("Name")).Trim)
                    SQLStr = SQLStr & ", Boxes = " & CStr(req("Boxes"))
                    SQLStr = SQLStr & ", Pack = " & CStr(req("Pack"))
                    SQLStr = SQLStr & ", GrossCost = " & Convert.ToString(req("GrossCost"), System.Globalization.CultureInfo.InvariantCulture)
                    ' AdjustmentCost is the method argument, not a column of the row, so every
                    ' line of the order gets the same value.
                    SQLStr = SQLStr & ", AdjustmentCost = " & AdjustmentCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    ' A DBNull vendor code clears the stored value to NULL instead of keeping the
                    ' old one.
                    If req("VendorCode") IsNot DBNull.Value Then
                        SQLStr = SQLStr & ", VendorCode = @VendorCode"
                        dbCommand.Parameters.AddWithValue("@VendorCode", CStr(req("VendorCode")).Trim)
                    Else
                        SQLStr = SQLStr & ", VendorCode = NULL"
                    End If

                    ' The update is keyed only on POLineId. The HardgoodOrderId set above also
                    ' moves the line onto this order if it belonged to another one.
                    SQLStr = SQLStr & " WHERE POLineId = " & CStr(req("POLineId"))
                Else
                    SQLStr = "INSERT INTO tblHardgoodOrderLines "
                    SQLStr = SQLStr & "(HardgoodOrderId, Type, HardgoodId, Name"
                    ' OrderId and CustomerId are written only on insert. The update branch never
                    ' changes them, so an existing line keeps its original links.
                    SQLStr = SQLStr & ", Boxes, Pack, OrderId, CustomerId, VendorCode, GrossCost, AdjustmentCost) VALUES "
                    SQLStr = SQLStr & "(" & HardgoodOrderId.ToString
                    SQLStr = SQLStr & ",@Type"
                    dbCommand.Parameters.AddWithValue("@Type", CStr(req("Type")).Trim)
                    SQLStr = SQLStr & "," & CStr(req("HardgoodId"))
                    SQLStr = SQLStr & ",@Name"
                    dbCommand.Parameters.AddWithValue("@Name", CStr(req("Name")).Trim)
                    SQLStr = SQLStr & "," & CStr(req("Boxes"))
                    SQLStr = SQLStr & "," & CStr(req("Pack"))
                    ' Null OrderId and CustomerId become SQL NULL. A non-null value is written as
                    ' the row's text form.
                    If req("OrderId") IsNot DBNull.Value Then
                        SQLStr = SQLStr & "," & CStr(req("OrderId"))
                    Else
                        SQLStr = SQLStr & ",NULL"
                    End If
                    If req("CustomerId") IsNot DBNull.Value Then
                        SQLStr = SQLStr & "," & CStr(req("CustomerId"))
                    Else
                        SQLStr = SQLStr & ",NULL"
                    End If
                    If req("VendorCode") IsNot DBNull.Value Then
                        SQLStr = SQLStr & ",@VendorCode"
                        dbCommand.Parameters.AddWithValue("@VendorCode", CStr(req("VendorCode")).Trim)
                    Else
                        SQLStr = SQLStr & ",NULL"
                    End If

                    ' GrossCost goes through Convert.ToString with the invariant culture, for the
                    ' same decimal-point reason as the header charges.
                    SQLStr = SQLStr & "," & Convert.ToString(req("GrossCost"), System.Globalization.CultureInfo.InvariantCulture)
                    SQLStr = SQLStr & "," & AdjustmentCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    SQLStr = SQLStr & ")"
                End If
                dbCommand.CommandText = SQLStr
                dbCommand.ExecuteNonQuery()
            Next
            '*************************************************
            'INSERT RECORDS IN TABLE tblHardgoodOrdersAndChanges(ALL CHANGES) 
            '*************************************************
            If Not arChanges Is Nothing Then
                ' Runs only when FillHardgoodOrderChanges produced an array. Each entry becomes
                ' one history row, credited to CreatedBy and stamped with the server's GETDATE()
                ' rather than the client clock.
                For Each change As OrderChanges In arChanges
                    dbCommand.Parameters.Clear()
                    SQLStr = "INSERT INTO tblHardgoodOrdersAndChanges (HardgoodOrderId, ChangedBy, "
                    SQLStr = SQLStr & "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                    SQLStr = SQLStr & HardgoodOrderId.ToString & ","
                    SQLStr = SQLStr & "@ChangedBy,"
                    dbCommand.Parameters.AddWithValue("@ChangedBy", CreatedBy.ToString)
                    SQLStr = SQLStr & "@FieldName,"
                    ' A null FieldName, OldValue or NewValue is stored as an empty string, not
                    ' NULL. AddWithValue would otherwise send no value for a null reference.
                    dbCommand.Parameters.AddWithValue("@FieldName", If(change.FieldName, ""))
                    SQLStr = SQLStr & "@OldValue,"
                    dbCommand.Parameters.AddWithValue("@OldValue", If(change.OldValue, ""))
                    SQLStr = SQLStr & "@NewValue,"
                    dbCommand.Parameters.AddWithValue("@NewValue", If(change.NewValue, ""))
                    ' In Visual Basic, Nothing compares equal to "". So both a null and an empty
                    ' Product are stored as NULL, and only a non-empty product name is passed as a
                    ' parameter.
                    If change.Product <> "" Then
                        SQLStr = SQLStr & "@Product,"
                        dbCommand.Parameters.AddWithValue("@Product", change.Product)
                    Else
                        SQLStr = SQLStr & "NULL,"
                    End If
                    SQLStr = SQLStr & "GETDATE()"
                    SQLStr = SQLStr & ")"
                    dbCommand.CommandText = SQLStr
                    dbCommand.ExecuteNonQuery()
                Next
            End If
            '*************************************************
            'INSERT RECORDS IN TABLE tblPurchaseOrderAdjustments 
            '*************************************************
            Dim NextId As Integer = GetNextID("tblPurchaseOrderAdjustments", "PurchaseOrderAdjustmentId")
            ' NextId is read once before the loop and incremented after each insert, so new
            ' adjustments get consecutive ids. For example, a first free id of 40 with two new
            ' rows inserts ids 40 and 41. Rows that are updated do not consume an id.
            For Each req In dtAdjustments.Rows
                dbCommand.Parameters.Clear()
                ' A PurchaseOrderAdjustmentId of -1 marks an adjustment that is not yet stored.
                ' Any other value is treated as an existing row and updated.
                If Not req("PurchaseOrderAdjustmentId") = -1 Then
                    SQLStr = "UPDATE tblPurchaseOrderAdjustments SET"
                    SQLStr = SQLStr & " AdjustmentTypeId = " & CStr(req("AdjustmentTypeId"))
                    SQLStr = SQLStr & ", Name = @Name"
                    dbCommand.Parameters.AddWithValue("@Name", CStr(req("Name")).Trim)
                    SQLStr = SQLStr & ", AdjustmentApplicationModeId = " & CStr(req("AdjustmentApplicationModeId"))
                    SQLStr = SQLStr & ", Value = " & Convert.ToString(req("Value"), System.Globalization.CultureInfo.InvariantCulture)
                    SQLStr = SQLStr & " WHERE PurchaseOrderAdjustmentId = " & CStr(req("PurchaseOrderAdjustmentId"))
                    ' The update is filtered by POType as well as the id. A row stored under a
                    ' different POType is therefore left untouched.
                    SQLStr = SQLStr & " AND POType = " & POType.ToString
                Else
                    SQLStr = "INSERT INTO tblPurchaseOrderAdjustments (PurchaseOrderAdjustmentId, POType, PurchaseOrderId, AdjustmentTypeId, Name, "
                    SQLStr = SQLStr & " AdjustmentApplicationModeId, Value) VALUES "
                    ' New adjustments are linked to this order through PurchaseOrderId and tagged
                    ' with the POType the caller passed in.
                    SQLStr = SQLStr & "(" & NextId.ToString & "," & POType.ToString & "," & HardgoodOrderId.ToString
                    SQLStr = SQLStr & "," & CStr(req("AdjustmentTypeId"))
                    SQLStr = SQLStr & ",@Name"
                    dbCommand.Parameters.AddWithValue("@Name", CStr(req("Name")).Trim)
                    SQLStr = SQLStr & "," & CStr(req("AdjustmentApplicationModeId"))
                    SQLStr = SQLStr & "," & Convert.ToString(req("Value"), System.Globalization.CultureInfo.InvariantCulture)
                    SQLStr = SQLStr & ")"
                    NextId = NextId + 1
                End If
                dbCommand.CommandText = SQLStr
                dbCommand.ExecuteNonQuery()
            Next
            ' The parameters are cleared so that SaveCostToPay receives the shared command with no
            ' @Name left over from the last adjustment row.
            dbCommand.Parameters.Clear()
            '*************************************************
            'INSERT THE RECORDS IN THE TABLE tblPurchaseOrderCostsToPay
            '*************************************************
            SaveCostToPay(HardgoodOrderId, dbCommand)
            '*************************************************
            dbTransaction.Commit()
            ' OK is set only after Commit. If the reload on the next line throws, the Catch block
            ' sees OK = True, skips the rollback of an already committed transaction, and the
            ' method still returns True.
            OK = True
            ' The reload happens after the commit, through GetHardgoodOrderLines. The caller's
            ' table is replaced by the stored lines, including ids generated for the inserted
            ' rows.
            dtProducts = GetHardgoodOrderLines(HardgoodOrderId)
        Catch
            ' A bare Catch swallows any exception. The caller learns of a failure only through the
            ' False return value.
            If Not OK AndAlso dbTransaction IsNot Nothing Then
                dbTransaction.Rollback()
                OK = False
            End If
        Finally
            ' Cleanup runs on both success and failure. The transaction is disposed only if
            ' BeginTransaction was reached.
            dbConnection.Close()
            If dbTransaction IsNot Nothing Then dbTransaction.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
        Return OK
    End Function

#End Region


    ''' <summary>
    ''' Lists the product codes used on farm order lines for a recipe, matching the recipe either as
    ''' the line's RecipeId or as its ComponentId. Rows are grouped by customer and code details,
    ''' and Lines counts the order lines in each group.
    ''' </summary>
    Public Function GetVendorProductCodes(ByVal RecipeId As Integer, ByVal VendorId As Integer) As DataTable

        Dim SqlStr As String

        ' In the output, a null SleeveCode, LabelType or FoodType is shown as '-'. The grouping
        ' below still uses the raw column values.
        SqlStr = "SELECT Customer, ProductCode, SleeveCode = ISNULL(SleeveCode,'-'), " & _
        " LabelType = ISNULL(LabelType,'-'), FoodType = ISNULL(FoodType,'-'), Lines = COUNT(*)"

        SqlStr = SqlStr & " FROM qryFarmOrderLines"
        SqlStr = SqlStr & " WHERE ProductCode IS NOT NULL "
        SqlStr = SqlStr & " AND (RecipeId = " & RecipeId.ToString & " OR ComponentId = " & RecipeId.ToString & ")"
        ' A VendorId of -1 turns off the vendor filter, so codes from all vendors are returned.
        If VendorId <> -1 Then
            SqlStr = SqlStr & " AND VendorId = " & VendorId.ToString
        End If
        SqlStr = SqlStr & " GROUP BY Customer, ProductCode, SleeveCode, LabelType, FoodType"
        GetVendorProductCodes = GetDataTable(SqlStr)

    End Function

    ''' <summary>
    ''' Returns the stored default product-code rows for one recipe and vendor pair. The table is
    ''' empty when no default exists.
    ''' </summary>
    Public Function GetDefaultVendorProductCode(ByVal RecipeId As Integer, ByVal VendorId As Integer) As DataTable

        Dim SqlStr As String

        SqlStr = "SELECT * "
        SqlStr = SqlStr & " FROM tblDefaultVendorProductCodes"
        SqlStr = SqlStr & " WHERE RecipeId = " & RecipeId.ToString
        SqlStr = SqlStr & " AND VendorId = " & VendorId.ToString
        GetDefaultVendorProductCode = GetDataTable(SqlStr, 900)

    End Function

    ''' <summary>
    ''' Looks up a recipe's default product code without a vendor. It returns Nothing when there is
    ''' none and the single row when exactly one exists.
    ''' </summary>
    Public Function GetDefaultVendorProductCode(ByVal RecipeId As Integer) As DataRow

        Dim dt As DataTable
        Dim SqlStr As String

        SqlStr = "SELECT * "
        SqlStr = SqlStr & " FROM tblDefaultVendorProductCodes"
        SqlStr = SqlStr & " WHERE RecipeId = " & RecipeId.ToString
        dt = GetDataTable(SqlStr)
        If dt.Rows.Count = 0 Then
            Return Nothing
        ElseIf dt.Rows.Count = 1 Then
            Return dt.Rows(0)
        Else
            ' More than one row means several vendors hold a default for this recipe. The
            ' ambiguity is reported by throwing rather than by picking one row.
            Throw New Exception("Error: There are more than one order line.")
        End If

    End Function

    ''' <summary>
    ''' Reads the comment and the RecipeDifferent flag of one farm sub-line. The flag goes out
    ''' through the ByRef argument and the trimmed comment is the return value.
    ''' </summary>
    Public Function GetFarmLineComments(ByVal SubLineId As Integer, ByRef RecipeDifferent As Boolean) As String

        Dim dt As DataTable
        Dim Sqlstr As String
        Dim Comments As String = ""

        Sqlstr = "SELECT Comments, RecipeDifferent"
        Sqlstr = Sqlstr & " FROM tblFarmLines "
        Sqlstr = Sqlstr & " WHERE SubLineId = " & SubLineId.ToString
        dt = GetDataTable(Sqlstr)
        ' Rows(0) is read without checking the row count, so a SubLineId with no farm line throws.
        ' The function expects the sub-line to exist.
        If dt.Rows(0)("Comments") IsNot DBNull.Value Then
            RecipeDifferent = CType(dt.Rows(0)("RecipeDifferent"), Boolean)
            Comments = CType(dt.Rows(0)("Comments"), String).Trim
        Else
            ' When there is no comment, a null RecipeDifferent is read as False. The branch above
            ' casts the flag directly.
            RecipeDifferent = dt.Rows(0)("RecipeDifferent") IsNot DBNull.Value AndAlso CType(dt.Rows(0)("RecipeDifferent"), Boolean)
            Comments = ""
        End If
        Return Comments

    End Function

    ''' <summary>
    ''' Gathers the comments from every farm line of an order line into one string. In the same pass
    ''' it adds up, into NDifferentUnits, the units of the lines flagged RecipeDifferent.
    ''' </summary>
    Public Function GetFarmOrderLineComments(ByVal LineId As Integer, ByRef NDifferentUnits As Integer) As String

        Dim dt As DataTable
        Dim dr As DataRow
        Dim Sqlstr As String
        Dim Comments As String = ""
        Dim comment As String
        ' Units is computed in SQL as Boxes*Pack. For example, 3 boxes of 10 give 30 units.
        Sqlstr = "SELECT Comments, RecipeDifferent, Units=Boxes*Pack"
        Sqlstr = Sqlstr & " FROM tblFarmLines "
        Sqlstr = Sqlstr & " WHERE LineId = " & LineId.ToString
        dt = GetDataTable(Sqlstr)
        NDifferentUnits = 0
        Comments = ""
        If dt.Rows.Count > 0 Then
            For Each dr In dt.Rows
                If dr("Comments") IsNot DBNull.Value Then
                    comment = CType(dr("Comments"), String).Trim
                    ' Comments are joined without a separator. A comment that already appears
                    ' anywhere in the collected text is skipped. For example, "Red" then "Red
                    ' roses" gives "RedRed roses", while "Red roses" then "Red" gives just "Red
                    ' roses".
                    If Comments.IndexOf(comment) = -1 Then
                        Comments = Comments & comment
                    End If
                End If

                ' Only flagged lines count. With a flagged line of 3 boxes × 10 and an unflagged
                ' line of 2 × 5, NDifferentUnits ends at 30.
                If dr("RecipeDifferent") = True Then
                    NDifferentUnits += CInt(dr("Units"))
                End If
            Next
        Else
            NDifferentUnits = 0
            Comments = ""
        End If
        Return Comments
    End Function

    ''' <summary>
    ''' Collects the farm-line comments behind one purchase-order line. It follows the FarmSubLineId
    ''' stored on tblProductOrderLines and uses the same duplicate-skipping concatenation as the
    ''' overload above.
    ''' </summary>
    Public Function GetFarmOrderLineComments(ByVal POLineId As Integer) As String

        Dim dt As DataTable
        Dim dr As DataRow
        Dim sqlstr As String
        Dim comments As String = ""
        Dim comment As String
        sqlstr = "SELECT Comments FROM tblFarmLines"
        sqlstr = sqlstr & " WHERE SubLineId IN ("
        sqlstr = sqlstr & " SELECT FarmSubLineId FROM tblProductOrderLines WHERE POLineId = " & POLineId.ToString
        sqlstr = sqlstr & ")"
        dt = GetDataTable(sqlstr)
        comments = ""
        If dt.Rows.Count > 0 Then
            For Each dr In dt.Rows
                If dr("Comments") IsNot DBNull.Value Then
                    comment = CType(dr("Comments"), String).Trim
                    If comments.IndexOf(comment) = -1 Then
                        comments = comments & comment
                    End If
                End If
            Next
        Else
            comments = ""
        End If
        Return comments
    End Function

    ''' <summary>
    ''' Upserts the default product and sleeve codes for a recipe and vendor. It tries an UPDATE
    ''' first and inserts a new row only when no row was changed. DateCreated and CreatedBy are
    ''' written only on insert.
    ''' </summary>
    Public Function InsertDefaultVendorProductCode(ByVal RecipeId As Integer, _
                                                   ByVal VendorId As Integer,
                                                   ByVal ProductCode As String,
                                                   ByVal SleeveCode As String,
                                                   ByVal SleeveCode2 As String,
                                                   ByVal CreatedBy As String) As Boolean

        Dim OK As Boolean = False
        Dim dbConnection As New SqlConnection(ConnectionStr)
        Dim dbCommand As New SqlCommand
        Dim dbTransaction As SqlTransaction = Nothing
        Dim SQLStr As String
        Dim n As Integer
        ' The creation stamp is built on the client as text: four-digit year, month, day, then
        ' 24-hour hours and minutes, in the invariant culture. It is then passed through
        ' FormatToSQL like the other string values.
        Dim Now As String = DateTime.Now.ToString("yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture)

        FormatToSQL(ProductCode)
        FormatToSQL(SleeveCode)
        FormatToSQL(SleeveCode2)
        FormatToSQL(Now)
        FormatToSQL(CreatedBy)
        Try
            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            SQLStr = "UPDATE tblDefaultVendorProductCodes SET ProductCode = " & ProductCode
            SQLStr = SQLStr & ", SleeveCode = " & SleeveCode
            SQLStr = SQLStr & ", SleeveCode2 = " & SleeveCode2
            SQLStr = SQLStr & " WHERE RecipeId = " & RecipeId.ToString
            SQLStr = SQLStr & " AND  VendorId = " & VendorId.ToString
            dbCommand.CommandText = SQLStr
            ' ExecuteNonQuery returns the number of rows the UPDATE touched. Zero means no default
            ' exists yet for this RecipeId and VendorId, and that is the only case that leads to
            ' the INSERT.
            n = dbCommand.ExecuteNonQuery
            If n = 0 Then
                SQLStr = "INSERT INTO tblDefaultVendorProductCodes "
                SQLStr = SQLStr & " (RecipeId, VendorId, ProductCode, SleeveCode, SleeveCode2, DateCreated, CreatedBy) VALUES ("
                SQLStr = SQLStr & RecipeId.ToString & "," & VendorId.ToString & "," & ProductCode & "," & SleeveCode
                SQLStr = SQLStr & "," & SleeveCode2 & "," & Now & "," & CreatedBy & ")"
                dbCommand.CommandText = SQLStr
                n = dbCommand.ExecuteNonQuery
            End If
            ' The UPDATE and the possible INSERT commit together. Any exception rolls both back
            ' and the method returns False.
            dbTransaction.Commit()
            OK = True
        Catch ex As Exception
            If dbTransaction IsNot Nothing Then dbTransaction.Rollback()
            OK = False
        Finally
            dbConnection.Close()
            If dbTransaction IsNot Nothing Then dbTransaction.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
        Return OK
    End Function

    ''' <summary>
    ''' Same upsert as the overload above, but it also stores LabelType and FoodType, on both the
    ''' update path and the insert path.
    ''' </summary>
    Public Function InsertDefaultVendorProductCode(ByVal RecipeId As Integer, _
                                                   ByVal VendorId As Integer, _
                                                   ByVal ProductCode As String, _
                                                   ByVal SleeveCode As String, _
                                                   ByVal SleeveCode2 As String, _
                                                   ByVal CreatedBy As String, _
                                                   ByVal LabelType As String, _
                                                   ByVal FoodType As String) As Boolean

        Dim OK As Boolean = False
        Dim dbConnection As New SqlConnection(ConnectionStr)
        Dim dbCommand As New SqlCommand
        Dim dbTransaction As SqlTransaction = Nothing
        Dim SQLStr As String
        Dim n As Integer
        Dim Now As String = DateTime.Now.ToString("yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture)

        FormatToSQL(ProductCode)
        FormatToSQL(SleeveCode)
        FormatToSQL(SleeveCode2)
        FormatToSQL(Now)
        FormatToSQL(CreatedBy)
        Try
            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            ' Both parameters are added once, before either statement, because the UPDATE and the
            ' INSERT both use @LabelType and @FoodType on the same command. A null argument is
            ' stored as an empty string.
            dbCommand.Parameters.AddWithValue("@LabelType", If(LabelType, ""))
            dbCommand.Parameters.AddWithValue("@FoodType", If(FoodType, ""))
            SQLStr = "UPDATE tblDefaultVendorProductCodes SET ProductCode = " & ProductCode
            SQLStr = SQLStr & ", SleeveCode = " & SleeveCode
            SQLStr = SQLStr & ", SleeveCode2 = " & SleeveCode2
            SQLStr = SQLStr & ", LabelType = @LabelType"
            SQLStr = SQLStr & ", FoodType = @FoodType"
            SQLStr = SQLStr & " WHERE RecipeId = " & RecipeId.ToString
            SQLStr = SQLStr & " AND  VendorId = " & VendorId.ToString
            dbCommand.CommandText = SQLStr
            n = dbCommand.ExecuteNonQuery
            ' The fallback INSERT is reached only when the UPDATE matched no row for this recipe
            ' and vendor.
            If n = 0 Then
                SQLStr = "INSERT INTO tblDefaultVendorProductCodes "
                SQLStr = SQLStr & " (RecipeId, VendorId, ProductCode, SleeveCode, SleeveCode2, DateCreated, CreatedBy, LabelType,FoodType) VALUES ("
                SQLStr = SQLStr & RecipeId.ToString & "," & VendorId.ToString & "," & ProductCode & "," & SleeveCode
                SQLStr = SQLStr & "," & SleeveCode2 & "," & Now & "," & CreatedBy & ",@LabelType,@FoodType)"
                dbCommand.CommandText = SQLStr
                n = dbCommand.ExecuteNonQuery
            End If
            dbTransaction.Commit()
            OK = True
        Catch ex As Exception
            If dbTransaction IsNot Nothing Then dbTransaction.Rollback()
            OK = False
        Finally
            dbConnection.Close()
            If dbTransaction IsNot Nothing Then dbTransaction.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
        Return OK

    End Function


    ''' <summary>
    ''' Deletes the default product code of one recipe and vendor. It returns True even when no row
    ''' matched.
    ''' </summary>
    Public Function DeleteDefaultVendorProductCode(ByVal RecipeId As Integer, ByVal VendorId As Integer) As Boolean

        Dim dbConnection As New SqlConnection(ConnectionStr)
        Dim dbCommand As New SqlCommand
        Dim SqlStr As String

        ' The connection is opened before the Try. A failure to connect therefore reaches the
        ' caller as an exception instead of a False return.
        dbConnection.Open()
        Try
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            SqlStr = " DELETE FROM tblDefaultVendorProductCodes "
            SqlStr = SqlStr & " WHERE VendorId = " & VendorId.ToString
            SqlStr = SqlStr & " AND RecipeId = " & RecipeId.ToString.Trim
            dbCommand.CommandText = SqlStr
            dbCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            dbConnection.Close()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Reports whether the vendor already uses this product code as the default for any other
    ''' recipe. The row of RecipeId itself is excluded, so re-saving a recipe's own code does not
    ''' count as a clash.
    ''' </summary>
    Public Function ExistsVendorProductCode(ByVal RecipeId As Integer, _
                                            ByVal VendorId As Integer, _
                                            ByVal ProductCode As String) As Boolean

        Dim dbConnection As New SqlConnection(ConnectionStr)
        Dim dbCommand As New SqlCommand
        Dim SqlStr As String
        Dim n As Integer
        Dim exists As Boolean = False

        dbConnection.Open()
        Try
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            SqlStr = " SELECT COUNT(*) FROM tblDefaultVendorProductCodes "
            SqlStr = SqlStr & " WHERE VendorId = " & VendorId.ToString
            SqlStr = SqlStr & " AND ProductCode = @ProductCode"
            ' ProductCode is trimmed before the comparison. A null ProductCode throws here, before
            ' the query runs.
            dbCommand.Parameters.AddWithValue("@ProductCode", ProductCode.ToString.Trim)
            SqlStr = SqlStr & " AND RecipeId <> " & RecipeId.ToString.Trim
            dbCommand.CommandText = SqlStr
            ' The COUNT(*) scalar is converted implicitly to Integer. Any count above zero means
            ' the code is already taken.
            n = dbCommand.ExecuteScalar
            If n = 0 Then
                exists = False
            Else
                exists = True
            End If
        Catch ex As Exception
            ' Errors are rethrown to the caller, unlike the write methods in this class, which
            ' turn failures into False.
            Throw ex
        Finally
            dbConnection.Close()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
        Return exists

    End Function

    ''' <summary>
    ''' Sets the RecipeDifferent flag and the comment of one farm sub-line. It returns False if the
    ''' statement fails.
    ''' </summary>
    Public Function UpdateFarmLine(ByVal SubLineId As Integer, _
                                   ByVal Comments As String, _
                                   ByVal RecipeDifferent As Boolean) As Boolean
        Dim Sqlstr As String
        Dim dbConnection As New SqlConnection(ConnectionStr)
        Dim dbCommand As New SqlCommand
        FormatToSQL(Comments)
        Sqlstr = "UPDATE tblFarmLines SET"
        ' CInt(True) is -1 in Visual Basic, so Math.Abs turns the flag into the 1 or 0 expected in
        ' the column. True becomes 1 and False becomes 0.
        Sqlstr = Sqlstr & " RecipeDifferent = " & Math.Abs(CInt(RecipeDifferent)).ToString
        ' Trim is applied to Comments after FormatToSQL, so it acts on the already formatted text.
        Sqlstr = Sqlstr & ", Comments = " & Comments.Trim
        Sqlstr = Sqlstr & " WHERE SubLineId = " & SubLineId.ToString
        ' The connection is opened outside the Try. A connection failure is thrown to the caller
        ' rather than returned as False.
        dbConnection.Open()
        dbCommand.Connection = dbConnection
        dbCommand.CommandType = CommandType.Text
        dbCommand.CommandText = Sqlstr
        Try
            dbCommand.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            Return False
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
            dbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the tblOrderLines row that owns the given farm sub-line, found through the
    ''' sub-line's LineId. The table is empty when the sub-line does not exist.
    ''' </summary>
    Public Function GetParentOrderLine(ByVal FarmSubLineId As Integer) As DataTable

        Dim Sqlstr As String
        Sqlstr = "SELECT * FROM tblOrderLines WHERE LineId IN (SELECT LineId FROM tblFarmLines WHERE SubLineId = "
        Sqlstr = Sqlstr & FarmSubLineId.ToString & ")"
        GetParentOrderLine = GetDataTable(Sqlstr)

    End Function

    ''' <summary>
    ''' Returns the earliest DateCreated among the farm lines of one order line. The query filters
    ''' only by LineId.
    ''' </summary>
    Public Function GetFirstDateFarmLinesCreated(ByVal OrderId As Integer, ByVal LineId As Integer) As Object

        Dim Sqlstr As String
        Dim dbConnection As New SqlConnection(ConnectionStr)
        Dim dbCommand As New SqlCommand

        Sqlstr = "SELECT MIN(DateCreated) FROM tblFarmLines"
        Sqlstr = Sqlstr & " WHERE LineId = " & LineId.ToString
        dbConnection.Open()
        dbCommand.Connection = dbConnection
        dbCommand.CommandType = CommandType.Text
        dbCommand.CommandText = Sqlstr
        Try
            ' MIN over no matching rows yields DBNull.Value, while a failed query returns Nothing.
            ' Callers can tell "no farm lines" apart from "error" that way.
            Return dbCommand.ExecuteScalar
        Catch ex As Exception
            Return Nothing
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
            dbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the earliest DateCreated among the farm lines of every order line that belongs to
    ''' the order.
    ''' </summary>
    Public Function GetFirstDateFarmLinesCreated(ByVal OrderId As Integer) As Object

        Dim Sqlstr As String
        Dim dbConnection As New SqlConnection(ConnectionStr)
        Dim dbCommand As New SqlCommand

        Sqlstr = "SELECT MIN(DateCreated) FROM tblFarmLines"
        Sqlstr = Sqlstr & " WHERE LineId IN ("
        Sqlstr = Sqlstr & "SELECT LineId FROM tblOrderLines WHERE OrderId = " & OrderId.ToString
        Sqlstr = Sqlstr & ")"
        dbConnection.Open()
        dbCommand.Connection = dbConnection
        dbCommand.CommandType = CommandType.Text
        dbCommand.CommandText = Sqlstr
        Try
            ' As in the other overload, DBNull.Value means the order has no farm lines and Nothing
            ' means the query failed.
            Return dbCommand.ExecuteScalar
        Catch ex As Exception
            Return Nothing
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
            dbCommand.Dispose()
        End Try

    End Function

#Region "Adjustments"

    ''' <summary>
    ''' Creates an adjustment type and hands its new id back through Id. The id comes from GetNextID
    ''' before the INSERT runs, so Id is already changed even when the method returns False.
    ''' </summary>
    Public Function InsertAdjustmentType(ByRef Id As Integer, ByVal Name As String, ByVal Type As Integer,
                            ByVal ApplicationMode As Integer, ByVal Amount As Double, ByVal Comments As String) As Boolean

        Dim SqlStr As String
        Dim dbConnection As New SqlConnection(ConnectionStr)
        Dim dbCommand As New SqlCommand
        Try
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            Id = CInt(GetNextID("tblPOAdjustmentTypes", "POAdjustmentTypeId"))
            SqlStr = "INSERT INTO tblPOAdjustmentTypes (POAdjustmentTypeId, Name, AdjustmentType, ApplicationMode, DefaultAmount, Comments) VALUES "
            SqlStr = SqlStr & "(" & Id.ToString
            ' Apostrophes are replaced by backticks so the text can sit inside the single-quoted
            ' literal. For example, Driver's fee is stored as Driver`s fee.
            SqlStr = SqlStr & ",'" & Name.Replace("'", "`") & "'"
            SqlStr = SqlStr & "," & Type.ToString
            SqlStr = SqlStr & "," & ApplicationMode.ToString
            ' DefaultAmount is written with the invariant culture, so a value such as 7.25 always
            ' reaches SQL with a dot.
            SqlStr = SqlStr & "," & Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' Visual Basic treats Nothing as equal to "", so both a null and an empty Comments are
            ' stored as NULL.
            If Comments = "" Then
                SqlStr = SqlStr & ",NULL)"
            Else
                SqlStr = SqlStr & ",'" & Comments.Replace("'", "`") & "')"
            End If
            dbCommand.CommandText = SqlStr
            dbCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            dbConnection.Close()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Overwrites every editable column of an existing adjustment type. It uses the same
    ''' apostrophe, amount and empty-comment rules as InsertAdjustmentType, and an unknown Id
    ''' changes nothing but still returns True.
    ''' </summary>
    Public Function UpdateAdjustmentType(ByVal Id As Integer, ByVal Name As String, ByVal Type As Integer,
                                         ByVal ApplicationMode As Integer, ByVal Amount As Double, ByVal Comments As String) As Boolean

        Dim SqlStr As String
        Dim dbConnection As New SqlConnection(ConnectionStr)
        Dim dbCommand As New SqlCommand
        Try
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            SqlStr = "UPDATE tblPOAdjustmentTypes SET"
            SqlStr = SqlStr & " Name = '" & Name.Replace("'", "`") & "'"
            SqlStr = SqlStr & ", AdjustmentType = " & Type.ToString
            SqlStr = SqlStr & ", ApplicationMode = " & ApplicationMode.ToString
            SqlStr = SqlStr & ", DefaultAmount = " & Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            If Comments = "" Then
                SqlStr = SqlStr & ", Comments = NULL"
            Else
                SqlStr = SqlStr & ", Comments = '" & Comments.Replace("'", "`") & "'"
            End If
            SqlStr = SqlStr & " WHERE POAdjustmentTypeId = " & Id.ToString
            dbCommand.CommandText = SqlStr
            dbCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            dbConnection.Close()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes one adjustment type inside a transaction. On failure, for example when the database
    ''' refuses the delete, the transaction is rolled back and False is returned.
    ''' </summary>
    Public Function DeleteAdjustmentType(ByVal Id As Integer) As Boolean

        Dim SqlStr As String
        Dim dbConnection As New SqlConnection(ConnectionStr)
        Dim dbCommand As New SqlCommand
        Dim dbTransaction As SqlTransaction = Nothing
        Try
            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Connection = dbConnection
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTransaction
            SqlStr = "DELETE FROM tblPOAdjustmentTypes WHERE POAdjustmentTypeId = " & Id.ToString
            dbCommand.CommandText = SqlStr
            dbCommand.ExecuteNonQuery()
            dbTransaction.Commit()
            Return True
        Catch ex As Exception
            If dbTransaction IsNot Nothing Then dbTransaction.Rollback()
            Return False
        Finally
            dbConnection.Close()
            If dbTransaction IsNot Nothing Then dbTransaction.Dispose()
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the adjustment type with the given id. The table is empty when the id is unknown.
    ''' </summary>
    Public Function GetAdjustmentType(ByVal id As Integer) As DataTable

        Dim SQLStr As String

        SQLStr = "SELECT * FROM tblPOAdjustmentTypes WHERE POAdjustmentTypeId = " & id.ToString
        Return GetDataTable(SQLStr)

    End Function


    ''' <summary>
    ''' Returns all adjustment types ordered by a caller-chosen column and direction.
    ''' </summary>
    Public Function GetAdjustmentTypes(ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim SQLStr As String
        Dim SortColumn As String
        Dim SortDirection As String = ""

        Using builder As New SqlCommandBuilder()
            ' QuoteIdentifier wraps the column name in brackets and doubles any closing bracket
            ' inside it. For example, Name becomes [Name], so SortBy is always read as a single
            ' column name.
            SortColumn = builder.QuoteIdentifier(If(SortBy, "").Trim)
        End Using
        ' Only ASC or DESC survive, case-insensitively and after trimming. For example, " desc"
        ' becomes DESC, and any other value leaves the direction empty, which SQL treats as
        ' ascending.
        Select Case If(SortMode, "").Trim.ToUpperInvariant
            Case "ASC", "DESC"
                SortDirection = SortMode.Trim.ToUpperInvariant
        End Select

        SQLStr = "SELECT * FROM tblPOAdjustmentTypes"
        SQLStr = SQLStr & " ORDER BY " & SortColumn & " " & SortDirection
        Return GetDataTable(SQLStr)

    End Function

    ''' <summary>
    ''' Returns the adjustment types of one AdjustmentType value, sorted by name.
    ''' </summary>
    Public Function GetAdjustmentTypes(ByVal Type As Integer) As DataTable

        Dim SQLStr As String
        SQLStr = "SELECT * FROM tblPOAdjustmentTypes Where AdjustmentType = " & Type.ToString
        SQLStr = SQLStr & " ORDER BY Name"
        Return GetDataTable(SQLStr)

    End Function

#End Region
End Class

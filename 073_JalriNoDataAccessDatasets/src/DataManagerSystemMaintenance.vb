' Runs database housekeeping actions for a company against SQL Server and records each run in
' tblMaintenanceDates. ExecuteAction looks up an action's description by id through
' GetMaintenanceDescription, then dispatches on that exact text to one private Delete method. Each
' Delete method opens its own connection and transaction, inserts a tblMaintenanceDates row, runs
' its delete or update statements, and then commits or rolls back everything as one unit. The
' Delete methods report failure through the returned Status rather than by throwing.
' GetMaintenanceDate reads the latest recorded dates from the same table, and
' GetMaintenanceActions lists the actions through the inherited GetDataTable.
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities

Public Class DataManagerSystemMaintenance

    Inherits DataManagerCommon


    ''' <summary>
    ''' Result of one ExecuteAction call. Executed is True only after the transaction has committed,
    ''' and AffectedRows counts rows hit by the delete statements, not the tblMaintenanceDates
    ''' insert.
    ''' </summary>
    Public Structure Status
        Public Action As String
        Public Executed As Boolean
        Public Message As String
        Public AffectedRows As Integer
    End Structure


    ''' <summary>
    ''' Every method here opens its own connection from Me.ConnectionString, so no connection is
    ''' held between calls.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)

    End Sub


    ''' <summary>
    ''' Rewrites the value in place as a SQL literal. An empty string, or Nothing (which VB compares
    ''' equal to ""), becomes the unquoted word NULL. Otherwise apostrophes become backticks and the
    ''' result is wrapped in quotes, so it's becomes 'it`s'. Calling it twice on the same variable
    ''' would quote the value again.
    ''' </summary>
    Private Sub FormatToSQL(ByRef Value As String)

        If Value = "" Then
            Value = "NULL"
        Else
            Value = "'" & Value.Replace("'", "`") & "'"
        End If

    End Sub


    ''' <summary>
    ''' Returns the first column of the first row from ExecuteScalar. That is Nothing when no row
    ''' comes back and DBNull.Value when the cell is NULL. The connection is closed and disposed in
    ''' Finally whatever happens, and errors go back to the caller.
    ''' </summary>
    Private Function GetValue(ByVal strSQL As String) As Object
        'Execute a SQL Statement and returns a value 
        Dim cn As New SqlConnection(Me.ConnectionString)
        Dim cm As New SqlCommand(strSQL, cn)
        Dim value As Object

        Try
            cm.Connection.Open()
            value = cm.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try

        Return value

    End Function


    ''' <summary>
    ''' Opens a connection, runs ExecuteReader and rethrows any failure. The Finally block closes
    ''' and disposes the command and connection before the reader is returned.
    ''' </summary>
    Private Function GetDataReader(ByVal strSQL As String) As SqlDataReader
        'Execute a SQL Statement and returns a datareader
        Dim cn As New SqlConnection(Me.ConnectionString)
        Dim cm As New SqlCommand(strSQL, cn)
        Dim dr As SqlDataReader

        Try
            cm.Connection.Open()
            dr = cm.ExecuteReader()
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try

        Return dr

    End Function


    Public Function GetMaintenanceActions() As DataTable
        'Get maintenance actions
        Dim SQL As String

        ' Rows sharing a Sort value come out in alphabetical order of Description.
        SQL = "SELECT * FROM tblMaintenanceActions ORDER BY Sort, Description ASC"
        Return GetDataTable(SQL)

    End Function


    Public Function GetMaintenanceDescription(ByVal ActionId As Integer) As String
        'Returns the description of a maintenance action

        Dim Description As String = ""
        Dim SQL As String = "SELECT Description FROM tblMaintenanceActions WHERE ActionId = " & ActionId.ToString

        Try
            ' When no row matches, GetValue returns Nothing and ToString throws. The empty Catch
            ' swallows that and any other error, leaving "", which ExecuteAction then reports as
            ' not implemented. A NULL Description also yields "".
            Description = GetValue(SQL).ToString.Trim
        Catch
        End Try

        Return Description

    End Function


    ''' <summary>
    ''' Uses two separate scalar queries, so each MAX is taken independently and the two values may
    ''' come from different runs. Only ActionId is filtered, so runs from all companies count. MAX
    ''' over no rows still returns one NULL row, so an action never run gives DBNull.Value in both
    ''' ByRef arguments, and callers must test for it before converting.
    ''' </summary>
    Public Sub GetMaintenanceDate(ByVal ActionId As Integer, ByRef DateExecuted As Object, ByRef DateFrom As Object)
        'Returns the last date a maintenance action was executed

        Dim SQL As String = "SELECT MAX(DateExecuted) AS DateExecuted FROM tblMaintenanceDates WHERE ActionId = " & ActionId.ToString
        DateExecuted = GetValue(SQL)

        SQL = "SELECT MAX(DateFrom) AS DateFrom FROM tblMaintenanceDates WHERE ActionId = " & ActionId.ToString
        DateFrom = GetValue(SQL)

    End Sub


    Public Function ExecuteAction(ByVal CompanyId As Integer, _
                                  ByVal ActionId As Integer, _
                                  ByVal DateFrom As Date, _
                                  ByVal ExecutedBy As String) As Status
        'Executes a maintenance action and returns the number of affected rows

        Dim Result As Status
        ' The description text, not the id, selects the routine. Renaming a description in
        ' tblMaintenanceActions sends that action to Case Else.
        Dim Description As String = GetMaintenanceDescription(ActionId)

        Select Case Description

            Case "Delete Products Never Sold"

                Result = DeleteProducts(CompanyId, ActionId, DateFrom, ExecutedBy)

            Case "Delete Sales Orders History"

                Result = DeleteSalesOrdersHistory(CompanyId, ActionId, DateFrom, ExecutedBy)

            Case "Delete Purchase Orders History"

                Result = DeletePurchaseOrdersHistory(CompanyId, ActionId, DateFrom, ExecutedBy)

            Case "Delete Farm Orders History"

                Result = DeleteFarmOrdersHistory(CompanyId, ActionId, DateFrom, ExecutedBy)


            Case "Delete Shipping Labels"

                Result = DeleteShippingLabels(CompanyId, ActionId, DateFrom, ExecutedBy)


            ' No database work happens here and no tblMaintenanceDates row is written. For
            ' example, an unknown ActionId gives Description "" and the message "'' action has not
            ' been implemented".
            Case Else

                Result.AffectedRows = 0
                Result.Executed = False
                Result.Message = "'" & Description & "' action has not been implemented"

        End Select

        ' Set after the Select so that every branch, including failures, reports which action was
        ' attempted.
        Result.Action = Description

        Return Result

    End Function


    ''' <summary>
    ''' Within one transaction, logs the run and then deletes tblOrdersAndChanges rows whose order
    ''' belongs to the company and is due on or before DateFrom. The log insert rolls back together
    ''' with the delete, so tblMaintenanceDates keeps only runs that committed.
    ''' </summary>
    Private Function DeleteSalesOrdersHistory(ByVal CompanyId As Integer, _
                                              ByVal ActionId As Integer, _
                                              ByVal DateFrom As Date, _
                                              ByVal ExecutedBy As String) As Status
        'Delete orders history and their changes

        Dim SQL As String
        Dim Result As Status
        Dim cn As New SqlConnection(Me.ConnectionString)
        Dim cm As New SqlCommand
        ' Stays Nothing if cn.Open or BeginTransaction fails; the Nothing checks in Catch and
        ' Finally depend on that.
        Dim tran As SqlTransaction

        Try
            cn.Open()
            tran = cn.BeginTransaction

            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = tran

            'Register the execution date
            FormatToSQL(ExecutedBy)

            SQL = "INSERT INTO tblMaintenanceDates (CompanyId, ActionId, DateExecuted, DateFrom, ExecutedBy) VALUES "
            ' DateExecuted is Today, which carries no time of day.
            SQL &= "(" & CompanyId.ToString & "," & ActionId.ToString & ",'" & Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "','" & DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'," & ExecutedBy & ")"
            cm.CommandText = SQL
            cm.ExecuteNonQuery()

            'Delete orders history and their changes
            SQL = "DELETE FROM tblOrdersAndChanges WHERE OrderId IN "
            SQL &= "( SELECT OrderId FROM tblOrders WHERE CompanyId = " & CompanyId.ToString
            ' The yyyyMMdd literal means midnight at the start of DateFrom's day. A DueDate
            ' exactly at that midnight is included, but one later that same day is kept.
            SQL &= " AND DueDate <= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' )"
            cm.CommandText = SQL
            ' Only this delete's row count is reported; the log insert is not counted.
            Dim AffectedRows As Integer = cm.ExecuteNonQuery()

            'Return the result
            Result.AffectedRows = AffectedRows
            Result.Message = "Sales orders history has been deleted succesfully"
            Result.Executed = True
            ' Result is filled before Commit. If Commit throws, the Catch overwrites Result with
            ' the failure values.
            tran.Commit()

        Catch ex As Exception
            Result.AffectedRows = 0
            Result.Message = "Error deleting sales orders history"
            Result.Executed = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            cn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try

        Return Result

    End Function


    ''' <summary>
    ''' Same steps as DeleteSalesOrdersHistory, but the deleted rows come from
    ''' tblFlowerOrdersAndChanges and are selected through the company's tblFlowerOrders due on or
    ''' before DateFrom.
    ''' </summary>
    Private Function DeletePurchaseOrdersHistory(ByVal CompanyId As Integer, _
                                              ByVal ActionId As Integer, _
                                              ByVal DateFrom As Date, _
                                              ByVal ExecutedBy As String) As Status
        'Delete orders history and their changes

        Dim SQL As String
        Dim Result As Status
        Dim cn As New SqlConnection(Me.ConnectionString)
        Dim cm As New SqlCommand
        Dim tran As SqlTransaction

        Try
            cn.Open()
            tran = cn.BeginTransaction

            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = tran

            'Register the execution date
            FormatToSQL(ExecutedBy)

            SQL = "INSERT INTO tblMaintenanceDates (CompanyId, ActionId, DateExecuted, DateFrom, ExecutedBy) VALUES "
            SQL &= "(" & CompanyId.ToString & "," & ActionId.ToString & ",'" & Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "','" & DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'," & ExecutedBy & ")"
            cm.CommandText = SQL
            cm.ExecuteNonQuery()

            'Delete orders history and their changes
            SQL = "DELETE FROM tblFlowerOrdersAndChanges WHERE FlowerOrderId IN "
            SQL &= "( SELECT FlowerOrderId FROM tblFlowerOrders WHERE CompanyId = " & CompanyId.ToString
            SQL &= " AND DueDate <= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' )"
            cm.CommandText = SQL
            Dim AffectedRows As Integer = cm.ExecuteNonQuery()

            'Return the result
            Result.AffectedRows = AffectedRows
            Result.Message = "Purchase orders history has been deleted succesfully"
            Result.Executed = True
            tran.Commit()

        Catch ex As Exception
            Result.AffectedRows = 0
            Result.Message = "Error deleting purchase orders history"
            Result.Executed = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            cn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try

        Return Result

    End Function


    ''' <summary>
    ''' Same steps as DeleteSalesOrdersHistory. It deletes tblFarmOrdersAndChanges rows whose
    ''' OrderId is among the company's tblOrders due on or before DateFrom.
    ''' </summary>
    Private Function DeleteFarmOrdersHistory(ByVal CompanyId As Integer, _
                                             ByVal ActionId As Integer, _
                                             ByVal DateFrom As Date, _
                                             ByVal ExecutedBy As String) As Status
        'Delete farm orders history

        Dim SQL As String
        Dim Result As Status
        Dim cn As New SqlConnection(Me.ConnectionString)
        Dim cm As New SqlCommand
        Dim tran As SqlTransaction

        Try
            cn.Open()
            tran = cn.BeginTransaction

            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = tran

            'Register the execution date
            FormatToSQL(ExecutedBy)

            SQL = "INSERT INTO tblMaintenanceDates (CompanyId, ActionId, DateExecuted, DateFrom, ExecutedBy) VALUES "
            SQL &= "(" & CompanyId.ToString & "," & ActionId.ToString & ",'" & Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "','" & DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'," & ExecutedBy & ")"
            cm.CommandText = SQL
            cm.ExecuteNonQuery()

            'Delete farm orders history
            SQL = "DELETE FROM tblFarmOrdersAndChanges WHERE OrderId IN "
            SQL &= "( SELECT OrderId FROM tblOrders WHERE CompanyId = " & CompanyId.ToString
            SQL &= " AND DueDate <= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' )"
            cm.CommandText = SQL
            Dim AffectedRows As Integer = cm.ExecuteNonQuery()

            'Return the result
            Result.AffectedRows = AffectedRows
            Result.Message = "Farm orders history has been deleted succesfully"
            Result.Executed = True
            tran.Commit()

        Catch ex As Exception
            Result.AffectedRows = 0
            Result.Message = "Error deleting farm orders history"
            Result.Executed = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            cn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try

        Return Result

    End Function


    ''' <summary>
    ''' Works in two phases. First, outside any transaction, it collects ids of recipes and combos
    ''' that have no tblOrderLines row and a DateModified on or before DateFrom. Then, inside one
    ''' transaction, it logs the run and deletes those ids with IN lists. The reads do not filter by
    ''' CompanyId; CompanyId only goes into the log row.
    ''' </summary>
    Private Function DeleteProducts(ByVal CompanyId As Integer, _
                                    ByVal ActionId As Integer, _
                                    ByVal DateFrom As Date, _
                                    ByVal ExecutedBy As String) As Status
        'Delete products never sold

        Dim SQL As String
        Dim Result As Status
        Dim cn As New SqlConnection(Me.ConnectionString)
        Dim cm As New SqlCommand
        Dim tran As SqlTransaction

        'Read recipes
        Dim da As SqlDataAdapter
        Dim dtRecipes As New DataTable
        Dim drRecipes As DataRow

        Try
            cn.Open()

            'Read regular recipes
            SQL = "SELECT tblRecipes.RecipeId"
            SQL &= " FROM tblRecipes LEFT OUTER JOIN"
            SQL &= " tblOrderLines ON tblRecipes.RecipeId = tblOrderLines.RecipeId"
            ' The LEFT OUTER JOIN with IS NULL keeps only recipes that have no matching order line
            ' at all. A recipe with any order line is excluded, and one with none appears once.
            SQL &= " WHERE tblOrderLines.RecipeId IS NULL"
            SQL &= " AND tblRecipes.DateModified <= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"

            da = New SqlDataAdapter(SQL, cn)
            da.Fill(dtRecipes)

            Dim RecipesToDelete As String = ""

            For Each drRecipes In dtRecipes.Rows
                ' Builds a comma list. For example, rows 4, 9 and 12 give "4,9,12,", and the
                ' trailing comma is cut below to "4,9,12".
                RecipesToDelete &= drRecipes("RecipeId") & ","
            Next

            ' Without this guard, Left would get a length of -1 on an empty list. An empty list
            ' also skips the recipe delete later.
            If RecipesToDelete <> "" Then
                RecipesToDelete = Left(RecipesToDelete, RecipesToDelete.Length - 1)
            End If

            'Read combos
            Dim CombosToDelete As String = ""

            ' Aliased to RecipeId so the reused dtRecipes keeps its column and the same loop code
            ' reads it. Combo ids are matched against tblOrderLines.RecipeId.
            SQL = "SELECT tblCombos.ComboId AS RecipeId"
            SQL &= " FROM tblCombos LEFT OUTER JOIN"
            SQL &= " tblOrderLines ON tblCombos.ComboId = tblOrderLines.RecipeId"
            SQL &= " WHERE tblOrderLines.RecipeId IS NULL"
            SQL &= " AND tblCombos.DateModified <= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"

            ' Clear drops the recipe rows but keeps the column, so Fill adds only combo rows.
            dtRecipes.Clear()
            da = New SqlDataAdapter(SQL, cn)
            da.Fill(dtRecipes)

            CombosToDelete = ""
            For Each drRecipes In dtRecipes.Rows
                CombosToDelete &= drRecipes("RecipeId") & ","
            Next

            If CombosToDelete <> "" Then
                CombosToDelete = Left(CombosToDelete, CombosToDelete.Length - 1)
            End If

            Dim AffectedRows As Integer

            ' The transaction starts only after both reads, so the id lists reflect the data as it
            ' was before the transaction began.
            tran = cn.BeginTransaction

            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = tran

            'Register the execution date
            FormatToSQL(ExecutedBy)

            SQL = "INSERT INTO tblMaintenanceDates (CompanyId, ActionId, DateExecuted, DateFrom, ExecutedBy) VALUES "
            SQL &= "(" & CompanyId.ToString & "," & ActionId.ToString & ",'" & Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "','" & DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'," & ExecutedBy & ")"
            cm.CommandText = SQL
            cm.ExecuteNonQuery()

            'Delete regular recipes
            If RecipesToDelete <> "" Then
                SQL = "DELETE FROM tblRecipes WHERE RecipeId IN (" & RecipesToDelete & ")"
                cm.CommandText = SQL
                AffectedRows = cm.ExecuteNonQuery()
                ' Result.AffectedRows starts at the Structure default of 0, so the += below is
                ' correct even when no recipes were deleted. For example, 3 recipes and 2 combos
                ' give 5.
                Result.AffectedRows = AffectedRows
            End If

            'Delete combos
            If CombosToDelete <> "" Then
                SQL = "DELETE FROM tblCombos WHERE ComboId IN (" & CombosToDelete & ")"
                cm.CommandText = SQL
                AffectedRows = cm.ExecuteNonQuery()
                Result.AffectedRows += AffectedRows
            End If

            'Return the result
            Result.Message = "Products have been deleted succesfully"
            Result.Executed = True
            tran.Commit()

        Catch ex As Exception

            Result.AffectedRows = 0
            Result.Message = "Error deleting products"
            Result.Executed = False
            If tran IsNot Nothing Then tran.Rollback()

        Finally

            cn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            ' da is still Nothing if cn.Open fails before the first adapter is created.
            If da IsNot Nothing Then da.Dispose()
            cm.Dispose()
            cn.Dispose()

        End Try

        Return Result

    End Function


    ''' <summary>
    ''' Within one transaction, logs the run, flags the company's orders due on or before DateFrom,
    ''' and then deletes tblFinalProductInventory rows for matching work orders in qryWorkOrders.
    ''' </summary>
    Private Function DeleteShippingLabels(ByVal CompanyId As Integer, _
                                    ByVal ActionId As Integer, _
                                    ByVal DateFrom As Date, _
                                    ByVal ExecutedBy As String) As Status
        'Delete shipping labels

        Dim SQL As String
        Dim Result As Status
        Dim cn As New SqlConnection(Me.ConnectionString)
        Dim cm As New SqlCommand
        Dim tran As SqlTransaction

        Try


            cn.Open()
            tran = cn.BeginTransaction

            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = tran


            'Register the execution date
            FormatToSQL(ExecutedBy)

            SQL = "INSERT INTO tblMaintenanceDates (CompanyId, ActionId, DateExecuted, DateFrom, ExecutedBy) VALUES "
            SQL &= "(" & CompanyId.ToString & "," & ActionId.ToString & ",'" & Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "','" & DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'," & ExecutedBy & ")"
            cm.CommandText = SQL
            cm.ExecuteNonQuery()

            'Make ShippingLabelsDeleted = 1 the orders due before the input due date
            SQL = "UPDATE tblOrders SET ShippingLabelsDeleted = 1"
            SQL &= " WHERE CompanyId = " & CompanyId.ToString
            SQL &= " AND DueDate <= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
            cm.CommandText = SQL
            cm.ExecuteNonQuery()

            'Delete shipping labels
            SQL = "DELETE FROM tblFinalProductInventory WHERE WorkOrderId IN "
            SQL &= "(SELECT WorkOrderId FROM qryWorkOrders WHERE CompanyId = " & CompanyId.ToString
            SQL &= " AND ShippingLabelsDeleted = 1"
            SQL &= " AND DueDate <= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "')"
            cm.CommandText = SQL
            ' AffectedRows counts only the tblFinalProductInventory rows deleted, not the orders
            ' flagged above.
            Dim AffectedRows As Integer = cm.ExecuteNonQuery()

            'Return the result
            Result.AffectedRows = AffectedRows
            Result.Message = "Shipping labels have been deleted succesfully"
            Result.Executed = True
            tran.Commit()

        Catch ex As Exception

            Result.AffectedRows = 0
            Result.Message = "Error deleting shipping labels"
            Result.Executed = False
            If tran IsNot Nothing Then tran.Rollback()

        Finally

            cn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cm.Dispose()
            cn.Dispose()

        End Try

        Return Result

    End Function

End Class

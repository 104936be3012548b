' Reads and writes production data on SQL Server, inheriting its connection string and query
' helpers from DataManagerCommon. Query text is built by concatenation: numeric ids are inlined,
' comma-separated id lists are rebuilt by ToIdList, sort clauses are rebuilt by ToOrderBy, and
' date bounds and names go in as SqlParameters. Results come back as DataTables through the base
' helpers or a SqlDataAdapter. Each write opens its own connection; the labor and group-membership
' writes run a delete and then an insert in one transaction, so the pair replaces a row as a unit.
' Most writes return False on failure, while methods that call stored procedures directly through
' SqlCommand let exceptions propagate.
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.BusinessEntities

Imports JalriNo.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Tools

Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.DataAccess

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon

    ''' <summary>
    ''' ANSI-marshalled bindings to the Windows print spooler in winspool.drv; strings are converted
    ''' to the ANSI code page, and the document info structure is passed by reference to
    ''' StartDocPrinter.
    ''' </summary>
    Private Declare Ansi Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" (ByVal pPrinterName As String, ByRef phPrinter As IntPtr, ByVal pDefault As Integer) As Integer
    Private Declare Ansi Function StartDocPrinter Lib "winspool.drv" Alias "StartDocPrinterA" (ByVal hPrinter As IntPtr, ByVal Level As Integer, ByRef pDocInfo As DOC_INFO_1) As Integer
    Private Declare Ansi Function StartPagePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Integer
    Private Declare Ansi Function WritePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr, ByVal pBuf As String, ByVal cdBuf As Integer, ByRef pcWritten As Integer) As Integer
    Private Declare Ansi Function EndDocPrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Integer
    Private Declare Ansi Function EndPagePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Integer
    Private Declare Ansi Function ClosePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Integer

    ''' <summary>
    ''' Both arrays have six entries in matching positions, so the same index gives a task's display
    ''' name in one and its code in the other, e.g. index 2 is Repack and RP.
    ''' </summary>
    Public Shared ProductionTasks() As String = {"Chop And Drop", "House Made", "Repack", "Others", "Box In Out", "Vases CD"}
    Public Shared ProductionTaskCodes() As String = {"FM", "HM", "RP", "OT", "BI", "VC"}

    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub


    ''' <summary>
    ''' Rebuilds a comma-separated id list so that each element is a parsed Long before it is
    ''' inlined into an IN clause, e.g. " 12, 7" becomes "12,7". An empty string, an empty element
    ''' such as "1,,2", or any non-numeric element makes Long.Parse throw FormatException, and a
    ''' value beyond the Long range throws OverflowException, so nothing is returned in those cases.
    ''' </summary>
    Private Shared Function ToIdList(ByVal Ids As String) As String
        Dim values As New List(Of String)
        For Each part As String In Ids.Split(","c)
            values.Add(Long.Parse(part.Trim()).ToString())
        Next
        Return String.Join(",", values)
    End Function

    ''' <summary>
    ''' Turns a comma-separated list of possibly dotted column names into bracket-quoted identifiers
    ''' plus an optional direction. For example, "o.DueDate, Customer" with "desc" gives
    ''' "[o].[DueDate],[Customer] DESC". Because the direction is appended once at the end, it
    ''' applies only to the last column, and the earlier ones sort ascending.
    ''' </summary>
    Private Shared Function ToOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String
        Dim columns As New List(Of String)
        Using builder As New SqlCommandBuilder()
            For Each column As String In SortBy.Split(","c)
                Dim names As New List(Of String)
                For Each part As String In column.Trim().Split("."c)
                    ' Existing brackets are stripped first so QuoteIdentifier can re-wrap the name
                    ' and double any embedded closing bracket; an empty part becomes "[]".
                    names.Add(builder.QuoteIdentifier(part.Trim().TrimStart("["c).TrimEnd("]"c)))
                Next
                columns.Add(String.Join(".", names))
            Next
        End Using
        ' A Nothing or blank mode yields an empty direction, which leaves a trailing space and the
        ' SQL default of ascending; any word other than ASC or DESC is rejected before any SQL
        ' runs.
        Dim mode As String = If(SortMode, "").Trim().ToUpperInvariant()
        If mode <> "" AndAlso mode <> "ASC" AndAlso mode <> "DESC" Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If
        Return String.Join(",", columns) & " " & mode
    End Function

    ''' <summary>
    ''' Rewrites the caller's variable in place, because it is ByRef. Nothing or "" becomes the
    ''' unquoted keyword NULL. Any other text is wrapped in single quotes with each apostrophe
    ''' replaced by a backtick, so "O'Neil" is stored as O`Neil and not as typed.
    ''' </summary>
    Private Sub FormatToSQL(ByRef strVar As String)

        If strVar = "" Then
            strVar = "NULL"
        Else
            strVar = "'" & strVar.Replace("'", "`") & "'"
        End If
    End Sub

    ''' <summary>
    ''' Returns released, locally produced orders for one company. CustomerIds "-1" means all
    ''' customers; otherwise it must be a valid id list for ToIdList. A Nothing CustomerIds differs
    ''' from "-1", so it reaches ToIdList and throws.
    ''' </summary>
    Public Function GetOrders(ByVal CompanyId As Integer, ByVal CustomerIds As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim parameters As New List(Of SqlParameter)
        Dim cmdSQL As String = "SELECT * FROM qryProductionOrders WHERE CompanyId = " & CompanyId.ToString

        If CustomerIds <> "-1" Then
            cmdSQL &= " AND CustomerId IN (" & ToIdList(CustomerIds) & ")"
        End If
        cmdSQL &= " AND DueDate >= @DueDateFrom"
        ' The lower date bound is always part of the query; a Nothing start date is sent as an
        ' empty string instead of leaving the clause out.
        parameters.Add(New SqlParameter("@DueDateFrom", If(DueDateFrom, "")))
        ' VB string comparison treats Nothing as "", so both Nothing and "" skip the upper bound.
        If DueDateTo <> "" Then
            cmdSQL &= " AND DueDate <= @DueDateTo"
            parameters.Add(New SqlParameter("@DueDateTo", DueDateTo))
        End If
        cmdSQL &= " AND LocalProduction = 1 AND Released = 1"
        cmdSQL &= " ORDER BY " & ToOrderBy(SortBy, SortMode)
        Return GetDataTableReader(cmdSQL, parameters)
    End Function

    ''' <summary>
    ''' Same filters as the other overload but for a single customer, where -1 means any customer.
    ''' SalesPersonId has no such escape value and is always applied, so passing -1 filters on a
    ''' salesperson id of -1.
    ''' </summary>
    Public Function GetOrders(ByVal CompanyId As Integer, ByVal CustomerId As Integer, ByVal SalesPersonId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim cmdSQL As String = "SELECT * FROM qryProductionOrders WHERE CompanyId = " & CompanyId.ToString

        Dim parameters As New List(Of SqlParameter)
        If CustomerId <> -1 Then
            cmdSQL &= " AND CustomerId = " & CustomerId.ToString
        End If
        cmdSQL &= " AND DueDate >= @DueDateFrom"
        parameters.Add(New SqlParameter("@DueDateFrom", If(DueDateFrom, "")))
        If DueDateTo <> "" Then
            cmdSQL &= " AND DueDate <= @DueDateTo"
            parameters.Add(New SqlParameter("@DueDateTo", DueDateTo))
        End If
        cmdSQL &= " AND SalesPersonId = " & SalesPersonId.ToString

        cmdSQL &= " AND LocalProduction = 1 AND Released = 1"
        cmdSQL &= " ORDER BY " & ToOrderBy(SortBy, SortMode)
        Return GetDataTableReader(cmdSQL, parameters)
    End Function

    ''' <summary>
    ''' Lines come back in LineId order, which callers can rely on for a stable display order.
    ''' </summary>
    Public Function GetOrderLines(ByVal OrderId As Integer) As DataTable

        Dim cmdSQL As String = "SELECT * FROM tblOrderLines WHERE OrderId = " & OrderId.ToString
        cmdSQL &= " ORDER BY LineId"

        Return GetDataTable(cmdSQL)
    End Function

    ''' <summary>
    ''' Returns a table that is empty when no line has the given id, rather than Nothing.
    ''' </summary>
    Public Function GetOrderLine(ByVal LineId As Integer) As DataTable
        Dim cmdSQL As String = "  SELECT * "
        cmdSQL &= " FROM tblOrderLines WHERE LineId = " & LineId.ToString

        Return GetDataTable(cmdSQL)
    End Function

    ''' <summary>
    ''' The whole BomIds string is passed as a single parameter, and the stored procedure splits it;
    ''' unlike GetOrderLinesDt, no ToIdList check happens here.
    ''' </summary>
    Public Function GetPlanningOrderLinesByBomIdMRP(ByVal BomIds As String) As DataTable
        Dim parameters As New List(Of SqlParameter)
        parameters.Add(New SqlParameter("@BomIds", BomIds))
        Return GetDataTableReader("EXEC MRPGetPlanningOrderLinesByBomIds @BomIds", parameters)
    End Function

    ''' <summary>
    ''' Every element of LineIds must parse as a Long, or ToIdList throws before the query runs.
    ''' </summary>
    Public Function GetOrderLinesDt(ByVal LineIds As String) As DataTable
        Dim cmdSQL As String = "SELECT * FROM qryOrderLines WHERE LineId IN ( " & ToIdList(LineIds) & ")"
        Return GetDataTable(cmdSQL)
    End Function
    ''' <summary>
    ''' Passes the raw line-id string and the BOM id to a stored procedure; the MRP variant below
    ''' has the same signature and calls a different procedure.
    ''' </summary>
    Public Function GetOrderLinesForBOMDocument(ByVal lineIds As String, bomId As Integer) As DataTable
        Dim parameters As New List(Of SqlParameter)
        parameters.Add(New SqlParameter("@bomId", bomId))
        parameters.Add(New SqlParameter("@lineIds", lineIds))
        Return GetDataTableReader("EXEC GetOrderLinesForBomDocument @bomId, @lineIds", parameters)
    End Function

    Public Function MRPGetOrderLinesForBOMDocument(ByVal lineIds As String, bomId As Integer) As DataTable
        Dim parameters As New List(Of SqlParameter)
        parameters.Add(New SqlParameter("@bomId", bomId))
        parameters.Add(New SqlParameter("@lineIds", lineIds))
        Return GetDataTableReader("EXEC MRPGetOrderLinesForBomDocument @bomId, @lineIds", parameters)
    End Function


    ''' <summary>
    ''' Selects a fixed column set from qryOrderLines for the given lines, so consumers of the BOM
    ''' document see the same columns whichever lines are chosen.
    ''' </summary>
    Public Function GetOrderLinesForBOMDocument(ByVal LineIds As String) As DataTable
        Dim cmdSQL As String = "  SELECT   LineId, Boxes, BoxesAssigned, ProductId, RecipeId, IsCombo, Name, VendorCode, ProductCode, OrderId, PONumber, Customer, CustomerId, "
        cmdSQL += " FinalCustomer, stemsperbunch, Stems, Pack, PackUnit, RetailPrice, Slot, BoxCode, ExternalSequenceNumber, PullDate, UPC, DueDate, UPCName, UPCText1, LineComments "
        cmdSQL += " FROM qryOrderLines  "
        cmdSQL += " WHERE LineId IN ( " & ToIdList(LineIds) & ")"
        Return GetDataTable(cmdSQL)
    End Function

    ''' <summary>
    ''' Returns the sub-line breakdown of one order line by ship method, PO number and box count.
    ''' </summary>
    Public Function GetOrderLineSubLines(ByVal LineId As Integer) As DataTable

        Dim cmdSQL As String = "SELECT OrderSubLineId, OrderId, LineId, ShipMethodCode, PONumber, Boxes FROM tblOrderSubLines WHERE LineId =" & LineId.ToString
        Return GetDataTable(cmdSQL)
    End Function

    ''' <summary>
    ''' Walks from the line to its order and then to the order's customer through nested TOP 1
    ''' subqueries, and returns that customer's IsProductionBased flag.
    ''' </summary>
    Public Function IsProductionBased(ByVal LineId As Integer) As Boolean
        Dim cmdSQL As String = "  SELECT IsProductionBased FROM tblCustomers WHERE CustomerId = "
        cmdSQL &= "       (SELECT TOP 1 CustomerId FROM tblOrders WHERE OrderId = "
        cmdSQL &= "            (SELECT TOP 1 OrderId FROM tblOrderLines WHERE LineId = " & LineId.ToString & ")"
        cmdSQL &= "        )"
        ' Boolean.Parse accepts only True or False text (any letter case, with surrounding
        ' whitespace allowed), so any other scalar result raises an exception instead of returning
        ' False.
        Return Boolean.Parse(GetScalar(cmdSQL))
    End Function

    ''' <summary>
    ''' Runs the ChangeStatusMaterialPlanning procedure for one recipe and records the user. Errors
    ''' are not caught, and the Using block closes the connection whether the call succeeds or
    ''' throws.
    ''' </summary>
    Public Sub ChangeStatusMaterial(ByVal recipeId As Integer, ByVal newValue As Integer, ByVal user As String)
        Dim cmd As New SqlCommand

        Using Connection As New SqlConnection(ConnectionString)
            cmd.Connection = Connection
            cmd.CommandText = "ChangeStatusMaterialPlanning"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@NewValue", newValue)
            cmd.Parameters.AddWithValue("@RecipeId", recipeId)
            cmd.Parameters.AddWithValue("@User", user)

            Connection.Open()

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Stores the chop-and-drop labor rate for a company, product type and stem count, replacing
    ''' any existing row with the same three keys. Returns True after commit; on any error it rolls
    ''' back, leaves the old row intact and returns False.
    ''' </summary>
    Public Function InsertChopAndDropLabor(ByVal CompanyId As Integer, ByVal ProductId As DataManagerProducts.ProductTypes, ByVal Stems As Integer, ByVal Labor As Single) As Boolean

        Dim cn As New SqlConnection(ConnectionString)
        Dim sSQL As String
        Dim myTrans As SqlTransaction
        Dim cmd As New SqlCommand

        Try
            cn.Open()
            'Inicio transacción
            myTrans = cn.BeginTransaction

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            cmd.Transaction = myTrans

            ' The delete and insert share one transaction, so readers never see the key pair
            ' missing, and a failed insert restores the deleted row.
            sSQL = "DELETE FROM tblChopAndDropLabor WHERE ProductId = " & CInt(ProductId).ToString
            sSQL &= " AND Stems = " & Stems.ToString
            sSQL &= " AND CompanyId = " & CompanyId.ToString
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()

            sSQL = "INSERT INTO tblChopAndDropLabor (CompanyId, ProductId, Stems, Labor) VALUES "
            ' Labor is formatted with the invariant culture so its decimal separator is always a
            ' dot; for example, 1.5 becomes "1.5", never "1,5", which the VALUES list would read
            ' as two values.
            sSQL &= "(" & CompanyId.ToString & "," & CInt(ProductId).ToString & "," & Stems.ToString & "," & Labor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"

            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()

            myTrans.Commit()

            Return True

        Catch ex As Exception
            ' myTrans is still Nothing if cn.Open failed, so the rollback only runs when a
            ' transaction was started.
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            cn.Close()
            If myTrans IsNot Nothing Then myTrans.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same replace-in-one-transaction behavior as InsertChopAndDropLabor, applied to the repack
    ''' labor table.
    ''' </summary>
    Public Function InsertRepackLabor(ByVal CompanyId As Integer, ByVal ProductId As DataManagerProducts.ProductTypes, ByVal Stems As Integer, ByVal Labor As Single) As Boolean

        Dim cn As New SqlConnection(ConnectionString)
        Dim sSQL As String
        Dim myTrans As SqlTransaction
        Dim cmd As New SqlCommand

        Try
            cn.Open()
            'Inicio transacción
            myTrans = cn.BeginTransaction

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            cmd.Transaction = myTrans

            sSQL = "DELETE FROM tblRepackLabor WHERE ProductId = " & CInt(ProductId).ToString
            sSQL &= " AND Stems = " & Stems.ToString
            sSQL &= " AND CompanyId = " & CompanyId.ToString
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()

            sSQL = "INSERT INTO tblRepackLabor (CompanyId, ProductId, Stems, Labor) VALUES "
            sSQL &= "(" & CompanyId.ToString & "," & CInt(ProductId).ToString & "," & Stems.ToString & "," & Labor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"

            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()

            myTrans.Commit()

            Return True

        Catch ex As Exception
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            cn.Close()
            If myTrans IsNot Nothing Then myTrans.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Fills a table from the MRPGetOrderLinesPlanning procedure with a 500-second timeout. The
    ''' adapter opens and closes the connection itself, and an error propagates to the caller.
    ''' </summary>
    Public Function GetOrderLinesPlanning(ByVal lineIds As String) As DataTable
        Dim dtResult As New DataTable
        Dim cmd As New SqlCommand
        Using Connection As New SqlConnection(ConnectionString)
            cmd.Connection = Connection
            cmd.CommandTimeout = 500
            cmd.CommandText = "MRPGetOrderLinesPlanning"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@LineIds", lineIds)
            Dim da As New SqlDataAdapter(cmd)
            da.Fill(dtResult)
        End Using
        Return dtResult
    End Function

    ''' <summary>
    ''' Looks up the rate stored by InsertChopAndDropLabor for the same three keys and returns 0
    ''' when no row exists, so a missing rate and a stored zero look the same to callers.
    ''' </summary>
    Public Function GetChopAndDropLabor(ByVal CompanyId As Integer, ByVal ProductId As DataManagerProducts.ProductTypes, ByVal Stems As Integer) As Single
        Dim dt As DataTable
        Dim sSQL As String
        GetChopAndDropLabor = 0
        sSQL = "SELECT Labor FROM tblChopAndDropLabor WHERE ProductId = " & CInt(ProductId).ToString
        sSQL &= " AND Stems = " & Stems.ToString
        sSQL &= " AND CompanyId = " & CompanyId.ToString

        dt = GetDataTable(sSQL)

        If dt.Rows.Count > 0 Then
            ' The Object value is converted implicitly to Single; a NULL Labor value would make
            ' this conversion throw.
            GetChopAndDropLabor = dt.Rows(0).Item("Labor")
        End If

        dt.Dispose()

    End Function
    ''' <summary>
    ''' Repack counterpart of GetChopAndDropLabor; it returns 0 when no row matches the company,
    ''' product type and stem count.
    ''' </summary>
    Public Function GetRepackLabor(ByVal CompanyId As Integer, ByVal ProductId As DataManagerProducts.ProductTypes, ByVal Stems As Integer) As Single
        Dim dt As DataTable
        Dim sSQL As String
        GetRepackLabor = 0
        sSQL = "SELECT Labor FROM tblRepackLabor WHERE ProductId = " & CInt(ProductId).ToString
        sSQL &= " AND Stems = " & Stems.ToString
        sSQL &= " AND CompanyId = " & CompanyId.ToString

        dt = GetDataTable(sSQL)

        If dt.Rows.Count > 0 Then
            GetRepackLabor = dt.Rows(0).Item("Labor")
        End If

        dt.Dispose()

    End Function

    ''' <summary>
    ''' Adds a work group for a company using parameters, and returns False instead of throwing on
    ''' any error.
    ''' </summary>
    Public Function InsertWorkGroup(ByVal CompanyId As Integer, ByVal Name As String) As Boolean
        Dim cn As New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand
        Dim sSQL As String

        sSQL = " INSERT INTO tblProductionGroups (CompanyId, Name) VALUES (@CompanyId,@Name) "

        Try
            cn.Open()
            cmd = New SqlCommand(sSQL, cn)
            cmd.Parameters.AddWithValue("@CompanyId", CompanyId)
            cmd.Parameters.AddWithValue("@Name", Name)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            ' cmd stays Nothing when cn.Open throws, so it is disposed only if it was created.
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Renames a group by GroupId; it returns True even when no row matched, because the
    ''' affected-row count is not checked.
    ''' </summary>
    Public Function UpdateWorkGroup(ByVal Id As Integer, ByVal Name As String) As Boolean
        Dim cn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim sSQL As String

        sSQL = " UPDATE tblProductionGroups SET Name = @Name WHERE GroupId = @GroupId "

        Try
            cn.Open()
            cmd = New SqlCommand(sSQL, cn)
            cmd.Parameters.AddWithValue("@GroupId", Id)
            cmd.Parameters.AddWithValue("@Name", Name)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Deletes the group row only; like the other deletes here, it reports True whether or not a
    ''' row existed.
    ''' </summary>
    Public Function DeleteWorkGroup(ByVal Id As Integer) As Boolean
        Dim cn As New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand
        Dim sSQL As String

        sSQL = "DELETE FROM tblProductionGroups WHERE GroupId = @GroupId "

        Try
            cn.Open()
            cmd = New SqlCommand(sSQL, cn)
            cmd.Parameters.AddWithValue("@GroupId", Id)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Removes every group membership of the employee, whichever group it belongs to.
    ''' </summary>
    Public Function DeleteEmployeeFromWorkGroup(ByVal Id As Integer) As Boolean
        Dim cn As New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand
        Dim sSQL As String

        sSQL = "DELETE FROM tblProductionGroupsAndEmployees WHERE EmployeeId = " & Id.ToString

        Try
            cn.Open()
            cmd = New SqlCommand(sSQL, cn)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Moves each listed employee into GroupId by deleting all of that employee's existing
    ''' memberships and then inserting the new one, all in one transaction. Each employee therefore
    ''' ends up in this group only, and a repeated id in the array still leaves a single row. A
    ''' Nothing array commits an empty transaction and returns True.
    ''' </summary>
    Public Function InsertEmployeesInWorkGroup(ByVal GroupId As Integer, ByVal EmployeeId() As Integer) As Boolean

        Dim cn As New SqlConnection(ConnectionString)
        Dim sSQL As String
        Dim myTrans As SqlTransaction
        Dim cmd As New SqlCommand

        Try
            cn.Open()
            'Inicio transacción
            myTrans = cn.BeginTransaction

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            cmd.Transaction = myTrans

            Dim i As Integer

            If Not EmployeeId Is Nothing Then

                For i = 0 To EmployeeId.Length - 1

                    sSQL = "DELETE FROM tblProductionGroupsAndEmployees WHERE EmployeeId = " & EmployeeId(i).ToString
                    cmd.CommandText = sSQL
                    cmd.ExecuteNonQuery()

                    sSQL = "INSERT INTO tblProductionGroupsAndEmployees (GroupId,EmployeeId) VALUES "
                    sSQL &= "(" & GroupId.ToString & "," & EmployeeId(i).ToString & ")"

                    cmd.CommandText = sSQL
                    cmd.ExecuteNonQuery()


                Next

            End If

            ' The result is set before Commit; if Commit throws, the catch overwrites it with
            ' False.
            InsertEmployeesInWorkGroup = True
            myTrans.Commit()

        Catch ex As Exception
            If myTrans IsNot Nothing Then myTrans.Rollback()
            InsertEmployeesInWorkGroup = False
        Finally
            cn.Close()
            If myTrans IsNot Nothing Then myTrans.Dispose()
            cmd.Dispose()
            cn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Lists a company's groups ordered by name, one row per group.
    ''' </summary>
    Public Function GetWorkGroups(ByVal CompanyId As Integer) As DataTable
        Dim sSQL As String

        sSQL = "SELECT * FROM tblProductionGroups WHERE CompanyId = " & CompanyId.ToString
        sSQL &= " ORDER BY Name ASC "

        Return GetDataTable(sSQL)

    End Function
    ''' <summary>
    ''' Not filtered by company. The LEFT JOINs keep centers that have no groups, as one row with
    ''' NULL GroupId and WorkGroup, while a center linked to three groups appears in three rows.
    ''' </summary>
    Public Function GetProductionCentersAndWorkGroups() As DataTable
        Dim sSQL As String

        sSQL = "SELECT  tblProductionCenters.CenterId "
        sSQL &= " , tblProductionCenters.Name AS ProductionCenter "
        sSQL &= " , tblProductionGroups.GroupId "
        sSQL &= " , tblProductionGroups.Name AS WorkGroup "
        sSQL &= " FROM tblProductionCenters "
        sSQL &= " LEFT JOIN [tblProductionCentersAndGroups] ON tblProductionCenters.CenterId = tblProductionCentersAndGroups.CenterId "
        sSQL &= " LEFT JOIN tblProductionGroups  ON tblProductionCentersAndGroups.groupId = tblProductionGroups.GroupId "
        sSQL &= " ORDER BY tblProductionCenters.Name ASC "


        Return GetDataTable(sSQL)

    End Function
    ''' <summary>
    ''' Records the creation time from the local clock, Date.Now, and a fixed CreatedBy value rather
    ''' than a caller-supplied user.
    ''' </summary>
    Public Function InsertProductionCenter(ByVal Name As String) As Boolean
        Dim cn As New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand
        Dim sSQL As String

        sSQL = " INSERT INTO tblProductionCenters (Name,CreatedBy,DateCreated) VALUES (@Name,@CreatedBy,@DateCreated) "
        Try
            cn.Open()
            cmd = New SqlCommand(sSQL, cn)
            cmd.Parameters.AddWithValue("@Name", Name)
            cmd.Parameters.AddWithValue("@CreatedBy", "GalviNor")
            cmd.Parameters.AddWithValue("@DateCreated", Date.Now)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Renames a center by CenterId and returns True even when no center has that id.
    ''' </summary>
    Public Function UpdateProductionCenter(ByVal Id As Integer, ByVal Name As String) As Boolean
        Dim cn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim sSQL As String

        sSQL = " UPDATE tblProductionCenters SET Name = @Name WHERE CenterId = @CenterId "

        Try
            cn.Open()
            cmd = New SqlCommand(sSQL, cn)
            cmd.Parameters.AddWithValue("@CenterId", Id)
            cmd.Parameters.AddWithValue("@Name", Name)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the center row by id and returns False instead of throwing if the database rejects
    ''' the delete.
    ''' </summary>
    Public Function DeleteProductionCenter(ByVal Id As Integer) As Boolean
        Dim cn As New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand
        Dim sSQL As String

        sSQL = "DELETE FROM tblProductionCenters WHERE CenterId = @CenterId "

        Try
            cn.Open()
            cmd = New SqlCommand(sSQL, cn)
            cmd.Parameters.AddWithValue("@CenterId", Id)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Removes only the link between one center and one group; the center and group rows themselves
    ''' remain.
    ''' </summary>
    Public Function deleteGroupsAssociatedtoProductionCenter(ByVal CenterId As Integer, ByVal GroupId As Integer) As Boolean
        Dim cn As New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand
        Dim sSQL As String

        sSQL = "DELETE FROM [tblProductionCentersAndGroups] WHERE CenterId = @CenterId AND GroupId = @GroupId "

        Try
            cn.Open()
            cmd = New SqlCommand(sSQL, cn)
            cmd.Parameters.AddWithValue("@CenterId", CenterId)
            cmd.Parameters.AddWithValue("@GroupId", GroupId)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' DISTINCT collapses the view's group and employee rows into one row per group. With
    ''' OnlyWithPeople set, rows without an EmployeeId are dropped, so groups that have only such
    ''' rows disappear from the list.
    ''' </summary>
    Public Function GetWorkGroups(ByVal CompanyId As Integer, ByVal OnlyWithPeople As Boolean) As DataTable
        Dim sSQL As String

        sSQL = "SELECT DISTINCT GroupId, [Group] AS Name"
        sSQL &= " FROM qryProductionGroupsAndEmployees"
        sSQL &= " WHERE CompanyId = " & CompanyId.ToString
        If OnlyWithPeople Then sSQL &= " AND EmployeeId IS NOT NULL"
        sSQL &= " ORDER BY [Group]"


        Return GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' GroupId is sorted first so each group's employees stay together, and the caller's columns
    ''' order rows within a group.
    ''' </summary>
    Public Function GetWorkGroups(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sSQL As String

        sSQL = "SELECT * FROM qryProductionGroupsAndEmployees WHERE CompanyId = " & CompanyId.ToString
        sSQL &= " ORDER BY GroupId," & ToOrderBy(SortBy, SortMode)

        Return GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Returns only active main tasks, with trailing spaces trimmed from their names.
    ''' </summary>
    Public Function GetProductionMainTask() As DataTable
        Dim sSQL As String


        sSQL = "SELECT ProductionMainTaskId, RTRIM(Name) AS Name FROM tblProductionMainTasks WHERE Active = 1 "
        sSQL &= " ORDER BY Name ASC"
        Return GetDataTable(sSQL)

    End Function
    ''' <summary>
    ''' Names are right-trimmed so padded values match and display cleanly in callers.
    ''' </summary>
    Public Function GetProductionTasks(ByVal CompanyId As Integer) As DataTable
        Dim sSQL As String

        sSQL = "SELECT TaskId, CompanyId, RTRIM(Name) AS Name, Labor  FROM tblProductionTasks WHERE CompanyId = " & CompanyId.ToString
        sSQL &= " ORDER BY Name"
        Return GetDataTable(sSQL)

    End Function

    ''' <summary>
    ''' Returns the integer produced by the BoxesPendingScanWOMRP procedure for one programming and
    ''' work order. The scalar goes through CStr and then Integer.Parse, so a missing or non-numeric
    ''' result throws instead of returning 0.
    ''' </summary>
    Public Function GetBoxesScannedByProductionWorkOrderLineIdMRP(ByVal programmingId As Integer, ByVal workOrderId As Integer) As Integer

        Dim cmd As New SqlCommand
        Dim ValueResult As Integer

        Using Connection As New SqlConnection(ConnectionString)
            cmd.Connection = Connection
            cmd.Connection.Open()

            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "BoxesPendingScanWOMRP"
            cmd.Parameters.AddWithValue("@WorkOrderId", workOrderId)
            cmd.Parameters.AddWithValue("@ProgrammingId", programmingId)
            ValueResult = Integer.Parse(CStr(cmd.ExecuteScalar()))
        End Using

        Return ValueResult
    End Function

    ''' <summary>
    ''' Inserts a task with an inlined name and labor value; TaskId plays no part in the insert.
    ''' </summary>
    Public Function InsertProductionTask(ByVal CompanyId As Integer, ByVal TaskId As Integer, ByVal Name As String, ByVal Labor As Single) As Boolean

        Dim cn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim sSQL As String


        ' After this call Name holds either NULL or a quoted literal, which is why it is
        ' concatenated below without its own quotes.
        FormatToSQL(Name)

        Try
            cn.Open()

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            sSQL = "INSERT INTO tblProductionTasks (CompanyId, Name, Labor) VALUES "
            sSQL &= "(" & CompanyId.ToString & "," & Name & "," & Labor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Updates a task's name and labor by TaskId. An empty name is written as NULL, because
    ''' FormatToSQL turns "" into the NULL keyword.
    ''' </summary>
    Public Function UpdateProductionTask(ByVal TaskId As Integer, ByVal Name As String, ByVal Labor As Single) As Boolean

        Dim cn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim sSQL As String

        FormatToSQL(Name)

        Try
            cn.Open()

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            sSQL = "UPDATE tblProductionTasks SET "
            sSQL &= "Name = " & Name
            sSQL &= ", Labor = " & Labor.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL &= " WHERE TaskId = " & TaskId.ToString
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes a task by id and returns False instead of throwing on a database error.
    ''' </summary>
    Public Function DeleteProductionTask(ByVal Id As Integer) As Boolean
        Dim cn As New SqlConnection(ConnectionString)
        Dim cmd As SqlCommand
        Dim sSQL As String

        sSQL = "DELETE FROM tblProductionTasks WHERE TaskId = " & Id.ToString

        Try
            cn.Open()
            cmd = New SqlCommand(sSQL, cn)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class

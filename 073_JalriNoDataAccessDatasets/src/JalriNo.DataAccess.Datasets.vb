' Provides the data-access layer for shipping boxes and their packing settings, built on the
' connection string and query helpers inherited from DataManagerCommon. Box writes (InsertBox,
' UpdateBox) build one SQL text per statement and run the box row plus its hardgood links inside a
' single transaction, so a failure rolls back and the call returns False. The pack setters use the
' same pattern: delete the keyed row, then insert it again only when a positive pack is given,
' while the pack getters return 0 when no row matches. The MRP readers call stored procedures with
' a long timeout and return filled DataTables, and GetComboRecipeMRP adds display labels to each
' row.
Imports JalriNo.DataAccess
Imports System.Data.SqlClient
Imports System.Web
Imports System.Linq
Imports System.Data
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.Common.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Integration.Core
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports GalviNor.Core

Partial Public Class DataManagerProducts
    Inherits DataManagerCommon

    ''' <summary>
    ''' Builds a manager bound to the given connection string, passing an empty second argument to
    ''' the base constructor.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, "")
    End Sub

    ''' <summary>
    ''' Rewrites the caller's string in place: an empty value becomes the literal NULL, and any
    ''' other value is wrapped in single quotes with each embedded apostrophe turned into a
    ''' backtick, so O'Hara becomes 'O`Hara'.
    ''' </summary>
    Private Sub FormatToSQL(ByRef Value As String)

        If Value = "" Then
            Value = "NULL"
        Else
            Value = "'" & Value.Replace("'", "`") & "'"
        End If

    End Sub

    ''' <summary>
    ''' Returns NULL when the object compares equal to Nothing, otherwise the object's ToString text
    ''' wrapped in single quotes.
    ''' </summary>
    Private Function FormatToSQL(ByVal Obj As Object) As String

        If Obj = Nothing Then
            Return "NULL"
        Else
            Return "'" & Obj.ToString & "'"
        End If

    End Function

#Region "BOXES"

    ''' <summary>
    ''' Inserts one tblBoxes row and one tblBoxesAndHardgoods row per entry in dtHardgoods, all in
    ''' one transaction. It returns True after commit, or False after rollback when any statement
    ''' throws. dtHardgoods must expose Type, Id and Quantity columns.
    ''' </summary>
    Public Function InsertBox(ByVal CompanyId As Integer, ByVal BoxCode As String, ByVal Name As String, ByVal Bouquet As Boolean, ByVal Arrangement As Boolean, ByVal Consumer As Boolean, ByVal Bulk As Boolean, _
                              ByVal dtHardgoods As DataTable, ByVal Length As Single, ByVal Width As Single, ByVal Height As Single, ByVal Weight As String, _
                              ByVal BoxTypeId As Integer, ByVal FullEQ As Decimal, ByVal BoxesPerPallet As Integer, ByVal BoxSizeCode As String, ByVal IntegrationCode As String, ByVal VendorCode As String, ByVal GtinExtensionDigit As String, Handling As Decimal, _
                              ByVal isPallet As Boolean) As Boolean

        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction
        Dim strSQL As String

        Connection.Open()

        Transaction = Connection.BeginTransaction

        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.Transaction = Transaction
        Command.Parameters.Clear()
        ' Name is the only value sent as a command parameter; every other value is written into
        ' the SQL text.
        Command.Parameters.AddWithValue("@Name", Name)

        Try

            ' The column list order must match the order in which the VALUES fragments below are
            ' appended, one fragment per column.
            strSQL = "INSERT INTO tblBoxes (CompanyId, BoxCode, Name, Bouquet, RoseBouquet, Arrangement, Consumer, [Bulk], Length, Width, Height, Weight, BoxTypeId, FullEquivalent, BoxesPerPallet, BoxSizeCode, IntegrationCode, VendorCode, GTINExtensionDigit, Handling, IsPallet)"
            strSQL &= " VALUES (" & CompanyId.ToString & ","

            ' Apostrophes in string values are doubled so that a code such as A'1 becomes 'A''1'
            ' in the text.
            strSQL &= "'" & Replace(BoxCode, "'", "''") & "', @Name "

            ' The single Bouquet flag fills both the Bouquet and RoseBouquet columns, so the two
            ' are always stored equal.
            If Bouquet Then
                strSQL &= ",1,1"
            Else
                strSQL &= ",0,0"
            End If

            If Arrangement Then
                strSQL &= ",1"
            Else
                strSQL &= ",0"
            End If

            If Consumer Then
                strSQL &= ",1"
            Else
                strSQL &= ",0"
            End If

            If Bulk Then
                strSQL &= ",1"
            Else
                strSQL &= ",0"
            End If

            ' Invariant culture keeps the decimal separator a dot, so a length of 12.5 is written
            ' as 12.5 and not 12,5 as some locales would write it.
            strSQL &= "," & Length.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL &= "," & Width.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL &= "," & Height.ToString(System.Globalization.CultureInfo.InvariantCulture)

            If Weight <> "" Then
                strSQL &= ",'" + Replace(Weight, "'", "''") + "'"
            Else
                strSQL &= ",NULL"
            End If

            strSQL &= "," & BoxTypeId.ToString

            ' A zero or negative full equivalent is stored as NULL rather than as a number.
            If FullEQ > 0 Then
                strSQL &= "," & FullEQ.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                strSQL &= ",NULL"
            End If

            strSQL &= "," & BoxesPerPallet.ToString

            If BoxSizeCode <> "" Then
                strSQL &= ",'" + Replace(BoxSizeCode, "'", "''") + "'"
            Else
                strSQL &= ",NULL"
            End If

            If IntegrationCode <> "" Then
                strSQL &= ",'" + Replace(IntegrationCode, "'", "''") + "'"
            Else
                strSQL &= ",NULL"
            End If

            If VendorCode <> "" Then
                strSQL &= ",'" + Replace(VendorCode, "'", "''") + "'"
            Else
                strSQL &= ",NULL"
            End If

            If GtinExtensionDigit <> "" Then
                strSQL &= ",'" + Replace(GtinExtensionDigit, "'", "''") + "'"
            Else
                strSQL &= ",NULL"
            End If

            ' Handling is written as a quoted literal when non-zero and as NULL when it is exactly
            ' 0.
            If Handling <> 0 Then
                strSQL &= ",'" + Handling.ToString(System.Globalization.CultureInfo.InvariantCulture) + "'"
            Else
                strSQL &= ",NULL"
            End If

            If isPallet Then
                strSQL &= ",1)"
            Else
                strSQL &= ",0)"
            End If

            Command.CommandText = strSQL
            Command.ExecuteNonQuery()

            ' Each hardgood row whose Type is exactly "Cardboard" is linked as Cardboard; any
            ' other Type value is stored as Other.
            For Each Row As DataRow In dtHardgoods.Rows

                If (Row.Item("Type") = "Cardboard") Then
                    strSQL = "INSERT INTO tblBoxesAndHardgoods (CompanyId, BoxCode, Type, HardgoodId, Quantity) VALUES "
                    strSQL &= "(" & CompanyId.ToString & ",'" + Replace(BoxCode, "'", "''") + "','Cardboard'," & CStr(Row.Item("Id")) & "," & System.Convert.ToString(Row.Item("Quantity"), System.Globalization.CultureInfo.InvariantCulture) + ")"

                Else
                    strSQL = "INSERT INTO tblBoxesAndHardgoods (CompanyId, BoxCode, Type, HardgoodId, Quantity) VALUES "
                    strSQL &= "(" & CompanyId.ToString & ",'" + Replace(BoxCode, "'", "''") + "','Other'," & CStr(Row.Item("Id")) & "," & System.Convert.ToString(Row.Item("Quantity"), System.Globalization.CultureInfo.InvariantCulture) + ")"
                End If

                Command.CommandText = strSQL
                Command.ExecuteNonQuery()

            Next

            Transaction.Commit()

            Return True

        Catch ex As Exception

            ' Undoes the box insert and any hardgood links already inserted, so a partial box is
            ' never left behind.
            Transaction.Rollback()

            Return False

        Finally

            ' Runs on both paths, releasing the connection, transaction and command whether the
            ' insert committed or rolled back.
            Connection.Close()
            Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Rewrites an existing box identified by BoxCode and CompanyId and replaces its full hardgood
    ''' list, all in one transaction. It returns False at once, without opening a connection, when
    ''' BoxCode differs from actualCode, so the code itself can never be changed through this
    ''' method.
    ''' </summary>
    Public Function UpdateBox(ByVal CompanyId As Integer, ByVal BoxCode As String, ByVal actualCode As String, ByVal Name As String, ByVal Bouquet As Boolean, ByVal Arrangement As Boolean, ByVal Consumer As Boolean, ByVal Bulk As Boolean, _
                              ByVal dtHardgoods As DataTable, ByVal Length As Single, ByVal Width As Single, ByVal Height As Single, ByVal Weight As String, _
                              ByVal BoxTypeId As Integer, ByVal FullEQ As Decimal, ByVal BoxesPerPallet As Integer, ByVal BoxSizeCode As String, ByVal IntegrationCode As String, ByVal VendorCode As String, ByVal GtinExtensionDigit As String, ByVal Handling As Decimal, ByVal isPallet As Boolean) As Boolean

        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction
        Dim strSQL As String

        If (BoxCode.ToString() = actualCode.ToString()) Then

            Connection.Open()

            Transaction = Connection.BeginTransaction

            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@Name", Name)

            Try

                strSQL = "UPDATE tblBoxes SET"

                ' Stamps the modification time from the database server clock.
                strSQL &= " DateModified = GETDATE(), "

                ' BoxCode is set to the same value used in the WHERE clause below, so this
                ' assignment never changes the key.
                strSQL &= " BoxCode = '" + Replace(BoxCode, "'", "''") + "',"

                strSQL &= " Name =  @Name, "

                If Bouquet Then
                    strSQL &= " Bouquet = 1,"
                    strSQL &= " RoseBouquet = 1,"
                Else
                    strSQL &= " Bouquet = 0,"
                    strSQL &= " RoseBouquet = 0,"
                End If

                If Arrangement Then
                    strSQL &= " Arrangement = 1,"
                Else
                    strSQL &= " Arrangement = 0,"
                End If

                If Consumer Then
                    strSQL &= " Consumer = 1,"
                Else
                    strSQL &= " Consumer = 0,"
                End If

                If Bulk Then
                    strSQL &= " [Bulk] = 1,"
                Else
                    strSQL &= " [Bulk] = 0,"
                End If

                strSQL &= " Length = " & Length.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                strSQL &= " Width = " & Width.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                strSQL &= " Height = " & Height.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","

                If Weight <> "" Then
                    strSQL &= " Weight = " & FormatSQLString(Weight) & ","
                Else
                    strSQL &= " Weight = NULL,"
                End If

                ' Handling equal to 0 clears the column to NULL, matching the insert rule.
                If Handling <> 0 Then
                    strSQL &= " Handling = " & FormatSQLString(Handling) & ","
                Else
                    strSQL &= " Handling = NULL,"
                End If

                strSQL &= " BoxTypeId = " & BoxTypeId.ToString & ","


                If FullEQ > 0 Then
                    strSQL &= " FullEquivalent = " & FullEQ.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                Else
                    strSQL &= " FullEquivalent = NULL, "
                End If

                strSQL &= " BoxesPerPallet = " & BoxesPerPallet.ToString & ","

                If BoxSizeCode <> "" Then
                    strSQL &= " BoxSizeCode = " & FormatSQLString(BoxSizeCode) & ","
                Else
                    strSQL &= " BoxSizeCode = NULL,"
                End If

                ' Unlike InsertBox, IntegrationCode and VendorCode are always passed to
                ' FormatSQLString, even when empty, and never replaced with NULL here.
                strSQL &= " IntegrationCode = " & FormatSQLString(IntegrationCode) & ","
                strSQL &= " VendorCode = " & FormatSQLString(VendorCode) & ","


                ' IIf evaluates both branches before choosing, so FormatSQLString is also called
                ' when GtinExtensionDigit is empty.
                strSQL += " GTINExtensionDigit = " + IIf(GtinExtensionDigit <> "", FormatSQLString(GtinExtensionDigit), "NULL") + ","

                ' IsPallet is the last assignment and carries no trailing comma, so the WHERE
                ' clause can follow directly.
                strSQL += " IsPallet = " + IIf(isPallet, "1", "0")

                strSQL &= " WHERE BoxCode = '" + Replace(BoxCode, "'", "''") + "'"
                strSQL &= " AND CompanyId = " & CompanyId.ToString

                Command.CommandText = strSQL
                Command.ExecuteNonQuery()

                ' All existing hardgood links for the box are deleted first, so the loop below
                ' rebuilds the list exactly from dtHardgoods; an empty table leaves the box with
                ' no hardgoods.
                strSQL = " DELETE FROM tblBoxesAndHardgoods WHERE BoxCode = '" + Replace(BoxCode, "'", "''") + "'"
                strSQL &= " AND CompanyId = " & CompanyId.ToString

                Command.CommandText = strSQL
                Command.ExecuteNonQuery()

                For Each Row As DataRow In dtHardgoods.Rows

                    If (Row.Item("Type") = "Cardboard") Then
                        strSQL = "INSERT INTO tblBoxesAndHardgoods (CompanyId, BoxCode, Type, HardgoodId, Quantity) VALUES "
                        strSQL &= "(" & CompanyId.ToString & ",'" + Replace(BoxCode, "'", "''") + "','Cardboard'," & CStr(Row.Item("Id")) & "," & System.Convert.ToString(Row.Item("Quantity"), System.Globalization.CultureInfo.InvariantCulture) + ")"

                    Else
                        strSQL = "INSERT INTO tblBoxesAndHardgoods (CompanyId, BoxCode, Type, HardgoodId, Quantity) VALUES "
                        strSQL &= "(" & CompanyId.ToString & ",'" + Replace(BoxCode, "'", "''") + "','Other'," & CStr(Row.Item("Id")) & "," & System.Convert.ToString(Row.Item("Quantity"), System.Globalization.CultureInfo.InvariantCulture) + ")"
                    End If

                    Command.CommandText = strSQL
                    Command.ExecuteNonQuery()

                Next

                Transaction.Commit()

                Return True

            Catch ex As Exception

                Transaction.Rollback()

                Return False

            Finally

                Connection.Close()
                Transaction.Dispose()
                Command.Dispose()
                Connection.Dispose()

            End Try

        Else

            Return False

        End If

    End Function

    ''' <summary>
    ''' Returns the hardgood recipe for one planning recipe from the MRPGetHardgoodRecipe procedure.
    ''' The adapter opens and closes the connection itself.
    ''' </summary>
    Public Function GetHardgoodRecipeMRP(ByVal planningRecipeId As Integer) As DataTable

        Dim dtHardgoodRecipe As New DataTable
        Dim Command As New SqlCommand

        Using Connection As New SqlConnection(ConnectionString)

            Command.Connection = Connection
            ' 500 seconds allows for long-running planning queries; the default is 30 seconds.
            Command.CommandTimeout = 500
            Command.CommandText = "MRPGetHardgoodRecipe"
            Command.CommandType = CommandType.StoredProcedure

            Command.Parameters.AddWithValue("@PlanningRecipeId", planningRecipeId)

            Dim da As New SqlDataAdapter(Command)
            da.Fill(dtHardgoodRecipe)

        End Using

        Return dtHardgoodRecipe

    End Function

    ''' <summary>
    ''' Returns the hardgood links of a box from the GetBoxHardgoods procedure, adding Item and Code
    ''' columns to each row. The result must contain Type, HardgoodId and Name columns.
    ''' </summary>
    Public Function GetBoxHardgoods(ByVal CompanyId As Integer, ByVal BoxCode As String) As DataTable

        Dim Sql As String
        Dim HardgoodType As String
        Dim Prefix As String

        Dim dt As New DataTable
        Dim dt2 As New DataTable

        ' Trimming ensures padded codes such as "B10  " are passed to the procedure as "B10".
        BoxCode = BoxCode.Trim()

        dt = GetDataTableInStoredProcedure("[dbo].[GetBoxHardgoods]", New SqlParameter("@BoxCode", BoxCode), New SqlParameter("@CompanyId", CompanyId))


        dt.Columns.Add("Item", Type.GetType("System.String"))
        dt.Columns.Add("Code", Type.GetType("System.String"))

        For Each Row As DataRow In dt.Rows

            HardgoodType = CStr(Row.Item("Type"))

            ' Type is trimmed before matching, so padded values such as "Other " still select the
            ' right lookup table.
            Select Case HardgoodType.Trim
                Case "Other"
                    Sql = "SELECT Name FROM tblHardgoods WHERE HardgoodId = " & CStr(Row.Item("HardgoodId"))
                    Prefix = "HG"
                Case "Cardboard"
                    Sql = "SELECT Name FROM tblCardboards WHERE CardboardId = " & CStr(Row.Item("HardgoodId"))
                    Prefix = "CR"
            End Select

            dt2.Clear()
            dt2 = GetDataTable(Sql)

            ' Item gets the prefix and id joined by a dash, e.g. HardgoodId 17 of type Other gives
            ' HG-17, while Code holds only the prefix HG-.
            Row.Item("Item") = Prefix + "-" + CStr(Row.Item("HardgoodId"))
            Row.Item("Code") = Prefix + "-"

            ' Name is overwritten with a dash only when the lookup returns Nothing; otherwise the
            ' procedure's Name value stays.
            If dt2 Is Nothing Then
                Row.Item("Name") = "-"
            End If
        Next

        dt2.Dispose()

        Return dt


    End Function


    ''' <summary>
    ''' Sets the pack count of a bouquet product in a box, keyed by company, box code, product and
    ''' stem count. The existing row is always deleted, and a new row is inserted only when Pack is
    ''' greater than 0, so passing 0 removes the setting. It returns False after rollback on any
    ''' error.
    ''' </summary>
    Public Function SetBouquetPack(ByVal CompanyId As Integer, ByVal ProductId As Integer, ByVal Stems As Integer, ByVal BoxCode As String, ByVal Pack As Single) As Boolean

        Dim Sql As String
        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction


        Try

            Connection.Open()

            Transaction = Connection.BeginTransaction

            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            Sql = "DELETE FROM tblBouquetPacks WHERE BoxCode = '" + Replace(BoxCode, "'", "''") + "'"
            Sql &= " AND ProductId = " & ProductId.ToString
            Sql &= " AND Stems = " & Stems.ToString
            Sql &= " AND CompanyId = " & CompanyId.ToString

            Command.CommandText = Sql
            Command.ExecuteNonQuery()

            If Pack > 0 Then
                Sql = "INSERT INTO tblBouquetPacks (CompanyId, BoxCode, ProductId, Stems, Pack) VALUES "
                Sql &= "(" & CompanyId.ToString & ",'" + Replace(BoxCode, "'", "''") + "'," & ProductId.ToString
                Sql &= "," & Stems.ToString & "," & Pack.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                Command.CommandText = Sql
                Command.ExecuteNonQuery()
            End If
            Transaction.Commit()
            Return True

        Catch ex As Exception

            ' Transaction is still Nothing when Open or BeginTransaction threw, so the rollback
            ' and dispose calls are guarded.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Return False

        Finally

            Connection.Close()
            If Transaction IsNot Nothing Then Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Sets the bulk pack for a flower and grade in a box. It shares tblBulkAndConsumerPacks with
    ''' consumer packs, and the fixed ProductId of Bulk keeps the two kinds apart. A Pack of 0
    ''' deletes the setting.
    ''' </summary>
    Public Function SetBulkPack(ByVal CompanyId As Integer, ByVal FlowerId As Integer, ByVal GradeId As Integer, ByVal BoxCode As String, ByVal Pack As Single) As Boolean

        Dim Sql As String
        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction

        Dim ProductId As ProductTypes = ProductTypes.Bulk

        Try

            Connection.Open()

            Transaction = Connection.BeginTransaction

            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            Sql = "DELETE FROM tblBulkAndConsumerPacks WHERE BoxCode = '" + Replace(BoxCode, "'", "''") + "'"
            ' The flower id is stored in the TypeId column.
            Sql &= " AND TypeId = " & FlowerId.ToString
            Sql &= " AND GradeId = " & GradeId.ToString
            Sql &= " AND ProductId = " & CInt(ProductId).ToString
            Sql &= " AND CompanyId = " & CompanyId.ToString

            Command.CommandText = Sql
            Command.ExecuteNonQuery()

            If Pack > 0 Then
                Sql = "INSERT INTO tblBulkAndConsumerPacks (CompanyId, ProductId, BoxCode, TypeId, GradeId, Pack) VALUES "
                Sql &= "(" & CompanyId.ToString & "," & CInt(ProductId).ToString & ",'" + Replace(BoxCode, "'", "''") + "'," & FlowerId.ToString
                Sql &= "," & GradeId.ToString & "," & Pack.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                Command.CommandText = Sql
                Command.ExecuteNonQuery()
            End If
            Transaction.Commit()
            Return True

        Catch ex As Exception

            If Transaction IsNot Nothing Then Transaction.Rollback()
            Return False

        Finally

            Connection.Close()
            If Transaction IsNot Nothing Then Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Mirrors SetBulkPack with ProductId fixed to Consumer, so only consumer rows for this flower,
    ''' grade and box are replaced.
    ''' </summary>
    Public Function SetConsumerPack(ByVal CompanyId As Integer, ByVal FlowerId As Integer, ByVal GradeId As Integer, ByVal BoxCode As String, ByVal Pack As Single) As Boolean

        Dim Sql As String
        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction

        Dim ProductId As ProductTypes = ProductTypes.Consumer

        Try

            Connection.Open()

            Transaction = Connection.BeginTransaction

            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            Sql = "DELETE FROM tblBulkAndConsumerPacks WHERE BoxCode = '" + Replace(BoxCode, "'", "''") + "'"
            Sql &= " AND TypeId = " & FlowerId.ToString
            Sql &= " AND GradeId = " & GradeId.ToString
            Sql &= " AND ProductId = " & CInt(ProductId).ToString
            Sql &= " AND CompanyId = " & CompanyId.ToString

            Command.CommandText = Sql
            Command.ExecuteNonQuery()

            If Pack > 0 Then
                Sql = "INSERT INTO tblBulkAndConsumerPacks (CompanyId, ProductId, BoxCode, TypeId, GradeId, Pack) VALUES "
                Sql &= "(" & CompanyId.ToString & "," & CInt(ProductId).ToString & ",'" + Replace(BoxCode, "'", "''") + "'," & FlowerId.ToString
                Sql &= "," & GradeId.ToString & "," & Pack.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                Command.CommandText = Sql
                Command.ExecuteNonQuery()
            End If
            Transaction.Commit()
            Return True

        Catch ex As Exception

            If Transaction IsNot Nothing Then Transaction.Rollback()
            Return False

        Finally

            Connection.Close()
            If Transaction IsNot Nothing Then Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Loads the combo recipe from MRPGetComboRecipe and, for each row, fills Type with a display
    ''' name and Code with a product prefix chosen from its ProductId. The result must contain
    ''' writable Type and Code columns.
    ''' </summary>
    Public Function GetComboRecipeMRP(ByVal planningId As Integer, ByVal recipeId As Integer) As DataTable

        Dim dtComboRecipe As New DataTable
        Dim row As DataRow
        Dim command As SqlCommand = New SqlCommand()

        Using Connection As New SqlConnection(ConnectionString)
            command.Connection = Connection
            command.CommandTimeout = 500
            command.CommandText = "MRPGetComboRecipe"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.AddWithValue("@PlanningId", planningId)
            command.Parameters.AddWithValue("@RecipeId", recipeId)

            Dim da As SqlDataAdapter = New SqlDataAdapter(command)
            da.Fill(dtComboRecipe)

            For Each row In dtComboRecipe.Rows
                ' A ProductId matching none of the five cases leaves that row's Type and Code as
                ' returned by the procedure.
                Select Case CType(row("ProductId"), ProductTypes)
                    Case ProductTypes.Arrangement
                        row("Type") = "Arrangement"
                        row("Code") = "AR-"
                    Case ProductTypes.Bouquet
                        row("Type") = "Bouquet"
                        row("Code") = "BQ-"
                    Case ProductTypes.Bulk
                        row("Type") = "Bulk"
                        row("Code") = "BK-"
                    Case ProductTypes.Consumer
                        row("Type") = "Consumer"
                        row("Code") = "CB-"
                    Case ProductTypes.RoseBouquet
                        row("Type") = "Rose Bouquet"
                        row("Code") = "BR-"
                End Select
            Next

        End Using

        Return dtComboRecipe

    End Function


    ''' <summary>
    ''' Returns the recipe lines shown when viewing a product, taken as-is from
    ''' MRPGetRecipeForViewProduct.
    ''' </summary>
    Public Function GetRecipeForViewProductMRP(ByVal planningId As Integer, ByVal recipeId As Integer) As DataTable

        Dim dtRecipeForViewProduct As New DataTable
        Dim command As SqlCommand = New SqlCommand()

        Using Connection As New SqlConnection(ConnectionString)
            command.Connection = Connection
            command.CommandTimeout = 500
            command.CommandText = "MRPGetRecipeForViewProduct"
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.AddWithValue("@PlanningId", planningId)
            command.Parameters.AddWithValue("@RecipeId", recipeId)

            Dim da As SqlDataAdapter = New SqlDataAdapter(command)
            da.Fill(dtRecipeForViewProduct)

        End Using

        Return dtRecipeForViewProduct

    End Function


    ''' <summary>
    ''' Returns the flower recipe for one planning recipe from MRPGetFlowerRecipe, with the same
    ''' 500-second timeout as the other MRP readers.
    ''' </summary>
    Public Function GetFlowerRecipeMRP(ByVal planningRecipeId As Integer) As DataTable

        Dim dtFlowerRecipe As New DataTable
        Dim Command As New SqlCommand

        Using Connection As New SqlConnection(ConnectionString)

            Command.Connection = Connection
            Command.CommandTimeout = 500
            Command.CommandText = "MRPGetFlowerRecipe"
            Command.CommandType = CommandType.StoredProcedure

            Command.Parameters.AddWithValue("@PlanningRecipeId", planningRecipeId)

            Dim da As New SqlDataAdapter(Command)
            da.Fill(dtFlowerRecipe)

        End Using

        Return dtFlowerRecipe

    End Function


    ''' <summary>
    ''' Reads the bouquet pack for the same key that SetBouquetPack writes, returning 0 when no row
    ''' exists. Exceptions are rethrown to the caller after the connection is closed.
    ''' </summary>
    Public Function GetBouquetPack(ByVal CompanyId As Integer, ByVal ProductId As ProductTypes, ByVal Stems As Integer, ByVal BoxCode As String) As Integer

        Dim Sql As String
        Dim Pack As Integer = 0
        Dim dt As New DataTable
        Dim Connection As New SqlConnection(Me.ConnectionString)


        Sql = "SELECT Pack FROM tblBouquetPacks WHERE BoxCode = '" + Replace(BoxCode, "'", "''") + "'"
        Sql &= " AND ProductId = " & CInt(ProductId).ToString
        Sql &= " AND Stems = " & Stems.ToString
        Sql &= " AND CompanyId = " & CompanyId.ToString

        ' The connection is opened here, and the adapter below shares it, so Fill leaves it open
        ' and the Finally block closes it.
        Dim command As New SqlCommand(Sql, Connection)
        command.Connection.Open()

        Dim da As New SqlDataAdapter(Sql, Connection)

        Try
            da.Fill(dt)

            If dt.Rows.Count > 0 Then
                ' Only the first matching row is read, and CInt rounds any fraction to the nearest
                ' integer, with halves going to the even number, so 2.5 yields 2.
                Pack = CInt(dt.Rows(0).Item("Pack"))
            End If

        Catch ex As Exception
            Throw (ex)

        Finally

            Connection.Close()
            command.Dispose()
            da.Dispose()
            Connection.Dispose()

        End Try

        Return Pack

    End Function

    ''' <summary>
    ''' Reads the bulk pack that SetBulkPack stores for the flower, grade and box, or 0 when none is
    ''' set.
    ''' </summary>
    Public Function GetBulkPack(ByVal CompanyId As Integer, ByVal FlowerId As Integer, ByVal GradeId As Integer, ByVal BoxCode As String) As Integer

        Dim Sql As String
        Dim Pack As Integer = 0
        Dim dt As New DataTable
        Dim Connection As New SqlConnection(Me.ConnectionString)

        Dim ProductId As ProductTypes = ProductTypes.Bulk

        Sql = "SELECT Pack FROM tblBulkAndConsumerPacks WHERE BoxCode = '" + Replace(BoxCode, "'", "''") + "'"
        Sql &= " AND TypeId = " & FlowerId.ToString
        Sql &= " AND GradeId = " & GradeId.ToString
        Sql &= " AND ProductId = " & CInt(ProductId).ToString
        Sql &= " AND CompanyId = " & CompanyId.ToString

        Dim command As New SqlCommand(Sql, Connection)
        command.Connection.Open()

        Dim da As New SqlDataAdapter(Sql, Connection)

        Try
            da.Fill(dt)

            If dt.Rows.Count > 0 Then
                Pack = CInt(dt.Rows(0).Item("Pack"))
            End If

        Catch ex As Exception
            Throw (ex)

        Finally

            Connection.Close()
            command.Dispose()
            da.Dispose()
            Connection.Dispose()

        End Try

        Return Pack

    End Function

    ''' <summary>
    ''' Reads the consumer bunch pack stored by SetConsumerPack, using the same table as bulk packs
    ''' but with ProductId Consumer, or 0 when none is set.
    ''' </summary>
    Public Function GetConsumerBunchPack(ByVal CompanyId As Integer, ByVal FlowerId As Integer, ByVal GradeId As Integer, ByVal BoxCode As String) As Integer

        Dim Sql As String
        Dim Pack As Integer = 0
        Dim dt As New DataTable
        Dim Connection As New SqlConnection(Me.ConnectionString)

        Dim ProductId As ProductTypes = ProductTypes.Consumer

        Sql = "SELECT Pack FROM tblBulkAndConsumerPacks WHERE BoxCode = '" + Replace(BoxCode, "'", "''") + "'"
        Sql &= " AND TypeId = " & FlowerId.ToString
        Sql &= " AND GradeId = " & GradeId.ToString
        Sql &= " AND ProductId = " & CInt(ProductId).ToString
        Sql &= " AND CompanyId = " & CompanyId.ToString

        Dim command As New SqlCommand(Sql, Connection)
        command.Connection.Open()

        Dim da As New SqlDataAdapter(Sql, Connection)

        Try
            da.Fill(dt)

            If dt.Rows.Count > 0 Then
                Pack = CInt(dt.Rows(0).Item("Pack"))
            End If

        Catch ex As Exception
            Throw (ex)

        Finally

            Connection.Close()
            command.Dispose()
            da.Dispose()
            Connection.Dispose()

        End Try

        Return Pack

    End Function

    ''' <summary>
    ''' ProductCodes and ProductTypeNames are parallel arrays, so index i of each describes the same
    ''' product, e.g. index 1 pairs BR with Rose Bouquet, the same prefix GetComboRecipeMRP assigns
    ''' to rose bouquets.
    ''' </summary>
    Public Shared BoxTypes() As String = {"Importer", "Super Market"}
    Public Shared ProductCodes() As String = {"BQ", "BR", "AR", "CB", "BK"}
    Public Shared ProductTypeNames() As String = {"Mixed Bouquet", "Rose Bouquet", "Arrangement", "Consumer Bunch", "Bulk"}

    ''' <summary>
    ''' Lists one company's boxes with right-trimmed code and name columns added before all table
    ''' columns, sorted by the column named in SortBy.
    ''' </summary>
    Public Function GetBoxes(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim Sql As String

        Sql = "SELECT RTRIM(BoxCode) AS TrimmedBoxCode, RTRIM(Name) AS TrimmedName, * FROM tblBoxes"
        Sql &= " WHERE CompanyId = " & CompanyId.ToString
        ' SortBy is bracketed, with any closing bracket doubled, so it is read as a single column
        ' name. Only a SortMode that trims and upper-cases to DESC sorts descending: " desc "
        ' gives DESC, while "down" or an empty string gives ASC.
        Sql &= " ORDER BY [" & Replace(SortBy, "]", "]]") & "] " & If(UCase(Trim(SortMode)) = "DESC", "DESC", "ASC")

        Return GetDataTable(Sql)

    End Function

    ''' <summary>
    ''' Returns every box row for all companies, with no filter or ordering.
    ''' </summary>
    Public Function GetBoxes() As DataTable

        Dim Sql As String

        Sql = "SELECT * FROM tblBoxes"
        Return GetDataTable(Sql)

    End Function

#End Region

End Class

' Reads and writes boxes, the hardgood rows attached to each box, and hardgood recipes in SQL
' Server, as one part of the partial DBManagerHardgoods class. Most methods open their own
' connection from ConnString and close it in a Finally. FindHardgoodRecipes and FindHardgoodRecipe
' can instead run on a caller's command, and so on its connection and transaction. Rows are turned
' into entities by LoadThinBox, LoadThinBoxHardgood and LoadThinHardgoodComponent. InsertBox and
' UpdateBox run the box row and its tblBoxesAndHardgoods rows in one transaction, so they commit
' or roll back together. On failure, some readers rethrow and others return Nothing, so each
' caller must handle its own method's contract.
#Region " Imports "

Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities


#End Region

Partial Public Class DBManagerHardgoods
    Inherits DBManagerCommon

#Region " Public Methods "


    ''' <summary>
    ''' Returns Nothing when the box has no hardgood rows; a failed query throws. An
    ''' empty list is never returned.
    ''' </summary>
    Public Function GetThinBoxHardgoods(ByVal BoxCode As String) As List(Of ThinBoxHardgood)

        Dim ConnectionDB As New SqlConnection(ConnString) ' Connection
        Dim CommandDB As New SqlCommand ' Command
        Dim DataReaderDB As IDataReader
        Dim CommandText As String = ""
        ' The list stays Nothing until the first row arrives, which is how a box with no rows
        ' yields Nothing instead of an empty list.
        Dim ThinBoxHardgoodList As List(Of ThinBoxHardgood) = Nothing

        CommandText = " SELECT  * from tblBoxesAndHardgoods"
        CommandText += " WHERE BoxCode = @BoxCode"

        ConnectionDB.Open()
        CommandDB.Connection = ConnectionDB
        CommandDB.CommandText = CommandText
        ' A Nothing BoxCode is sent as an empty string, so the query still runs and matches only
        ' rows whose code is empty.
        CommandDB.Parameters.AddWithValue("@BoxCode", If(BoxCode, String.Empty))

        Try

            DataReaderDB = CommandDB.ExecuteReader

            While DataReaderDB.Read

                If ThinBoxHardgoodList Is Nothing Then
                    ThinBoxHardgoodList = New List(Of ThinBoxHardgood)
                End If

                Dim ThinBoxHardgood As New ThinBoxHardgood

                ' The object returned by the loader replaces the one just created, so each row
                ' adds its own separate instance to the list.
                ThinBoxHardgood = LoadThinBoxHardgood(DataReaderDB)

                ThinBoxHardgoodList.Add(ThinBoxHardgood)

            End While

        Catch ex As Exception

            Throw

        Finally
            ' The reader is closed and disposed only while it is still open, and cleanup runs
            ' whether the loop finished or threw.
            If DataReaderDB IsNot Nothing Then
                If Not DataReaderDB.IsClosed Then
                    DataReaderDB.Close()
                    DataReaderDB.Dispose()
                End If
            End If
            ConnectionDB.Close()
            ConnectionDB.Dispose()
            CommandDB.Dispose()
        End Try

        Return ThinBoxHardgoodList

    End Function

    ''' <summary>
    ''' Returns every tblBoxes row through the inherited GetDataTable helper, with no filter or
    ''' ordering.
    ''' </summary>
    Public Function GetBoxesDataTable() As DataTable

        Dim CommandText As String = ""

        CommandText &= " SELECT * FROM tblBoxes"
        Return GetDataTable(CommandText)

    End Function

    ''' <summary>
    ''' Finds the boxes used by any recipe of a combo, joining on BoxSizeCode, which holds a box
    ''' code. DISTINCT collapses a box that several recipes of the same combo share into one row.
    ''' </summary>
    Public Function GetBoxesDataTableByComboId(ByVal ComboId As Integer) As DataTable

        Dim CommandText As String = ""

        CommandText &= "  SELECT DISTINCT tblboxes.* "
        CommandText &= " FROM tblboxes "
        CommandText &= " INNER JOIN tblComboRecipeBoxSizes  ON tblboxes.BoxCode = tblComboRecipeBoxSizes.BoxSizeCode "
        CommandText &= " INNER JOIN tblComboRecipes On tblComboRecipes.RecipeId = tblComboRecipeBoxSizes.ComboRecipeId "
        ' ComboId is an Integer, so the concatenated text is only digits and an optional minus
        ' sign.
        CommandText &= " WHERE tblComboRecipes.ComboId = " & ComboId.ToString

        Return GetDataTable(CommandText)

    End Function

    ''' <summary>
    ''' Looks up the stored box by the given box's BoxCode. Returns Nothing when no row exists;
    ''' a failed read throws. A null Box or BoxCode throws before the Try and reaches the caller.
    ''' </summary>
    Public Function GetBoxExternal(ByVal Box As ThinBox) As ThinBox

        Dim ConnectionDB As New SqlConnection(ConnString) ' Connection
        Dim CommandDB As New SqlCommand ' Command
        Dim DataReaderDB As IDataReader
        Dim CommandText As String = "Select * from tblBoxes WHERE BoxCode = @BoxCode"

        CommandDB.Connection = ConnectionDB
        CommandDB.CommandText = CommandText
        ' The code is bound as a parameter, not embedded in the statement text.
        CommandDB.Parameters.AddWithValue("@BoxCode", Box.BoxCode.ToString)
        ConnectionDB.Open()

        Try

            DataReaderDB = CommandDB.ExecuteReader()

            ' Only the first matching row is read. Any later rows with the same code are ignored.
            If DataReaderDB.Read Then
                ' Returning inside the Try still runs the Finally, so the reader is closed only
                ' after LoadThinBox has consumed the current row.
                Return LoadThinBox(DataReaderDB)
            Else
                Return Nothing
            End If

        Catch ex As Exception

            Throw

        Finally

            If DataReaderDB IsNot Nothing Then

                If Not DataReaderDB.IsClosed Then
                    DataReaderDB.Close()
                    DataReaderDB.Dispose()
                End If

            End If


            ConnectionDB.Close()
            ConnectionDB.Dispose()
            CommandDB.Dispose()

        End Try


    End Function

    ''' <summary>
    ''' Rewrites one box row and replaces all of its hardgood rows in a single transaction. Returns
    ''' True after commit; on any failure it rolls back and rethrows.
    ''' </summary>
    Public Function UpdateBox(ByVal Box As Box) As Boolean

        Dim ConnectionDB As New SqlConnection(ConnString)
        Dim CommandDB As New SqlCommand()


        ConnectionDB.Open()
        ' The transaction begins right after the connection opens. Every statement below is
        ' enlisted in it through CommandDB.Transaction.
        Dim TransactionDB As SqlTransaction = ConnectionDB.BeginTransaction

        CommandDB.Connection = ConnectionDB
        CommandDB.CommandType = CommandType.Text
        CommandDB.Transaction = TransactionDB


        Try
            Dim CommandTextDB As String
            CommandTextDB = "UPDATE tblBoxes SET"
            CommandTextDB += " BoxCode = @BoxCode,"
            CommandTextDB += " Name = @Name,"
            ' Bouquet and RoseBouquet are always written as a pair. A Bouquet of 1 sets both to 1,
            ' and any other value, for example 2, sets both to 0.
            If Box.ThinBox.Bouquet = 1 Then
                CommandTextDB += " Bouquet = 1,"
                CommandTextDB += " RoseBouquet = 1,"
            Else
                CommandTextDB += " Bouquet = 0,"
                CommandTextDB += " RoseBouquet = 0,"
            End If
            CommandTextDB += " Arrangement =" & Box.ThinBox.Arrangement.ToString & ","
            CommandTextDB += " Consumer = " & Box.ThinBox.Consumer.ToString & ","
            CommandTextDB += " [Bulk] = " & Box.ThinBox.Bulk.ToString & ","
            ' The invariant culture keeps a dot as the decimal separator. For example, 12.5 stays
            ' "12.5" and never becomes "12,5", which would split the SET list.
            CommandTextDB += " Length = " & Box.ThinBox.Length.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            CommandTextDB += " Width = " & Box.ThinBox.Width.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            CommandTextDB += " Height = " & Box.ThinBox.Height.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            CommandTextDB += " BoxTypeId = " & Box.ThinBox.BoxTypeId.ToString & ","
            ' A FullEquivalent of zero or less is stored as NULL. For example, 0 writes
            ' "FullEquivalent = NULL", while 3 writes "FullEquivalent = 3".
            If (Box.ThinBox.FullEquivalent > 0) Then CommandTextDB += " FullEquivalent = " & Box.ThinBox.FullEquivalent.ToString & "," Else CommandTextDB += " FullEquivalent = NULL, "
            CommandTextDB += " BoxesPerPallet = " & Box.ThinBox.BoxesPerPallet.ToString


            ' The row is matched by owner and foreign code, not by BoxCode, so this update can
            ' change the box's BoxCode itself.
            CommandTextDB += " WHERE OwnerCompanyId = " & Box.ThinBox.OwnerId.ToString
            CommandTextDB += " AND ForeignCode = @ForeignCode"

            CommandDB.Parameters.AddWithValue("@BoxCode", If(Box.ThinBox.BoxCode, String.Empty))
            CommandDB.Parameters.AddWithValue("@Name", If(Box.ThinBox.Name, String.Empty))
            CommandDB.Parameters.AddWithValue("@ForeignCode", Box.ThinBox.ForeignCode.ToString)
            ' @Type is added once with an empty value so the insert loop can reset its Value for
            ' each component. All parameters stay on the command across every statement it runs.
            CommandDB.Parameters.AddWithValue("@Type", String.Empty)

            ' This delete runs before the UPDATE and finds the box through owner and foreign code.
            ' That removes the hardgood rows filed under the box's current code, before a rename
            ' could orphan them.
            CommandDB.CommandText = " DELETE FROM tblBoxesAndHardgoods WHERE BoxCode IN (SELECT BoxCode FROM tblBoxes WHERE OwnerCompanyId = " & Box.ThinBox.OwnerId.ToString & " AND ForeignCode = @ForeignCode)"
            CommandDB.ExecuteNonQuery()

            CommandDB.CommandText = CommandTextDB
            CommandDB.ExecuteNonQuery()

            ' This second delete targets the new @BoxCode, so rows already filed under that code
            ' are cleared before the components are inserted.
            CommandTextDB = " DELETE FROM tblBoxesAndHardgoods WHERE BoxCode = @BoxCode"
            CommandDB.CommandText = CommandTextDB
            CommandDB.ExecuteNonQuery()

            ' Each component becomes one tblBoxesAndHardgoods row, with CompanyId fixed at 0 and a
            ' Nothing type name stored as an empty string.
            For Each ThinHardgoodComponent As ThinHardgoodComponent In Box.Hardgoods.HardgoodComponents

                CommandDB.Parameters("@Type").Value = If(ThinHardgoodComponent.Hardgood.HardgoodType.Name, String.Empty)
                CommandTextDB = "INSERT INTO tblBoxesAndHardgoods (CompanyId, BoxCode, Type, HardgoodId, Quantity) VALUES "
                CommandTextDB += "(0,@BoxCode,@Type," & ThinHardgoodComponent.Hardgood.Id.ToString & "," & ThinHardgoodComponent.Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                CommandDB.CommandText = CommandTextDB
                CommandDB.ExecuteNonQuery()

            Next

            TransactionDB.Commit()

            Return True

        Catch ex As Exception

            ' The rollback undoes both deletes, the update and any inserts already run, so the box
            ' keeps its previous rows.
            TransactionDB.Rollback()
            UpdateBox = False
            Throw ex

        Finally

            ' This cleanup runs after both the Return True and the rethrow.
            ConnectionDB.Close()
            TransactionDB.Dispose()
            CommandDB.Dispose()
            ConnectionDB.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Inserts a box row and its hardgood rows in one transaction. Returns True after commit; on
    ''' failure it rolls back and rethrows.
    ''' </summary>
    Public Function InsertBox(ByVal Box As Box) As Boolean

        Dim ConnectionDB As New SqlConnection(ConnString)
        Dim CommandDB As New SqlCommand()

        ConnectionDB.Open()
        Dim TransactionDB As SqlTransaction = ConnectionDB.BeginTransaction

        CommandDB.Connection = ConnectionDB
        CommandDB.CommandType = CommandType.Text
        CommandDB.Transaction = TransactionDB

        Try


            Dim CommandTextDB As String
            ' The column list must stay in the same order as the values appended below, because
            ' the statement is positional.
            CommandTextDB = "INSERT INTO tblBoxes (CompanyId, BoxCode, Name, Bouquet, RoseBouquet, Arrangement, "
            CommandTextDB += "Consumer, [Bulk], Length, Width, Height, BoxTypeId, FullEquivalent, BoxesPerPallet"
            CommandTextDB += " , DateTransferred, ForeignCode, OwnerCompanyId)"
            ' CompanyId is always written as 0, matching the hardgood rows inserted below.
            CommandTextDB += " VALUES (0,"
            CommandTextDB += "@BoxCode,@Name"
            ' As in UpdateBox, only a Bouquet of 1 sets both Bouquet and RoseBouquet to 1, and any
            ' other value writes 0 for both.
            If Box.ThinBox.Bouquet = 1 Then
                CommandTextDB += ",1,1"
            Else
                CommandTextDB += ",0,0"
            End If
            CommandTextDB += "," & Box.ThinBox.Arrangement.ToString
            CommandTextDB += "," & Box.ThinBox.Consumer.ToString
            CommandTextDB += "," & Box.ThinBox.Bulk.ToString
            CommandTextDB += "," & Box.ThinBox.Length.ToString(System.Globalization.CultureInfo.InvariantCulture)
            CommandTextDB += "," & Box.ThinBox.Width.ToString(System.Globalization.CultureInfo.InvariantCulture)
            CommandTextDB += "," & Box.ThinBox.Height.ToString(System.Globalization.CultureInfo.InvariantCulture)
            CommandTextDB += "," & Box.ThinBox.BoxTypeId.ToString
            ' A FullEquivalent of zero or less is stored as NULL, the same rule UpdateBox applies.
            If (Box.ThinBox.FullEquivalent > 0) Then CommandTextDB += "," & Box.ThinBox.FullEquivalent.ToString Else CommandTextDB &= ",NULL"
            CommandTextDB += "," & Box.ThinBox.BoxesPerPallet.ToString
            ' DateTransferred is taken from the server clock at insert time, not from the entity.
            CommandTextDB += ", GETDATE()"
            ' ForeignCode and OwnerId are embedded as text produced by the inherited
            ' FormatSQLString, not bound as parameters.
            CommandTextDB += ", " + FormatSQLString(Box.ThinBox.ForeignCode)
            CommandTextDB += ", " + FormatSQLString(Box.ThinBox.OwnerId)
            CommandTextDB += ")"

            CommandDB.Parameters.AddWithValue("@BoxCode", If(Box.ThinBox.BoxCode, String.Empty))
            CommandDB.Parameters.AddWithValue("@Name", If(Box.ThinBox.Name, String.Empty))
            CommandDB.Parameters.AddWithValue("@Type", String.Empty)

            CommandDB.CommandText = CommandTextDB
            CommandDB.ExecuteNonQuery()

            ' The hardgood rows reuse @BoxCode and the same transaction, so a failed row insert
            ' also removes the new box row on rollback.
            For Each ThinHardgoodComponent As ThinHardgoodComponent In Box.Hardgoods.HardgoodComponents

                CommandDB.Parameters("@Type").Value = If(ThinHardgoodComponent.Hardgood.HardgoodType.Name, String.Empty)
                CommandTextDB = "INSERT INTO tblBoxesAndHardgoods (CompanyId, BoxCode, Type, HardgoodId, Quantity) VALUES "
                CommandTextDB += "(0,@BoxCode,@Type," & ThinHardgoodComponent.Hardgood.Id.ToString & "," & ThinHardgoodComponent.Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                CommandDB.CommandText = CommandTextDB
                CommandDB.ExecuteNonQuery()

            Next

            TransactionDB.Commit()

            Return True

        Catch ex As Exception

            TransactionDB.Rollback()
            InsertBox = False
            Throw ex

        Finally
            ConnectionDB.Close()
            TransactionDB.Dispose()
            CommandDB.Dispose()
            ConnectionDB.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Loads the hardgood components of a box into a HardgoodRecipe, adding a display Name taken
    ''' from the table that matches each row's Type.
    ''' </summary>
    Public Function GetBoxHardgoods(ByVal BoxCode As String) As HardgoodRecipe

        ' The recipe is created up front, so a box with no rows returns an empty recipe, not
        ' Nothing.
        Dim hardgoodsRecipe As New HardgoodRecipe
        Dim ConnectionDB As New SqlConnection(ConnString) ' Connection
        Dim CommandDB As New SqlCommand ' Command
        Dim DataReaderDB As IDataReader
        ' The CASE reads the name from tblHardgoods for 'Other' and from tblCardBoards for
        ' 'Cardboard', keyed by the same HardgoodId. Any other Type gets a NULL Name.
        Dim CommandText As String = "SELECT  CompanyId, BoxCode, HardgoodId, Type, Quantity, Name = CASE Type WHEN 'Other' THEN"
        CommandText &= " (SELECT     name"
        CommandText &= " FROM tblHardgoods "
        CommandText &= " WHERE   HardgoodId = tblBoxesAndHardgoods.HardgoodId) WHEN 'Cardboard' THEN"
        CommandText &= " (SELECT     name"
        CommandText &= " FROM tblCardBoards"
        CommandText &= " WHERE CardboardId = tblBoxesAndHardgoods.HardgoodId) END"
        CommandText &= " FROM tblBoxesAndHardgoods where BoxCode = @BoxCode"

        ConnectionDB.Open()
        CommandDB.Connection = ConnectionDB
        CommandDB.CommandText = CommandText
        CommandDB.Parameters.AddWithValue("@BoxCode", If(BoxCode, String.Empty))

        Try

            DataReaderDB = CommandDB.ExecuteReader

            While DataReaderDB.Read

                Dim ThinHardgoodComponent As ThinHardgoodComponent
                ThinHardgoodComponent = LoadThinHardgoodComponent(DataReaderDB)
                hardgoodsRecipe.HardgoodComponents.Add(ThinHardgoodComponent)

            End While

        Catch ex As Exception

            ' A failed read is not rethrown here, unlike GetThinBoxHardgoods. Components already
            ' added are dropped and Nothing is returned, so callers must test for Nothing.
            hardgoodsRecipe = Nothing

        Finally
            If DataReaderDB IsNot Nothing Then
                If Not DataReaderDB.IsClosed Then
                    DataReaderDB.Close()
                    DataReaderDB.Dispose()
                End If
            End If
            ConnectionDB.Close()
            ConnectionDB.Dispose()
            CommandDB.Dispose()
        End Try

        Return hardgoodsRecipe

    End Function

    ''' <summary>
    ''' Loads every line of one hardgood recipe, with each item's code and name taken from
    ''' qryHardgoodItems.
    ''' </summary>
    Public Function GetHardgoodRecipe(ByVal HardgoodRecipeId As Integer) As List(Of ThinHardgoodComponent)

        Dim ConnectionDB As New SqlConnection(ConnString) ' Connection
        Dim CommandDB As New SqlCommand ' Command
        Dim DataReaderDB As IDataReader
        Dim CommandText As String

        ' The list is created up front, so an unknown recipe id yields an empty list. Only a
        ' failed query yields Nothing.
        Dim HardgoodComponents As New List(Of ThinHardgoodComponent)

        CommandText = "SELECT tblHardgoodRecipes.HardgoodRecipeId, tblHardgoodRecipes.Type, tblHardgoodRecipes.HardgoodId, tblHardgoodRecipes.Quantity,"
        CommandText &= " qryHardgoodItems.Code, qryHardgoodItems.Name, tblHardgoodRecipes.DateModified, tblHardgoodRecipes.ForeignId, "
        CommandText &= " tblHardgoodRecipes.OwnerCompanyId, tblHardgoodRecipes.DateTransferred"
        ' The inner join matches on both Type and HardgoodId. A recipe line with no matching item
        ' in qryHardgoodItems is left out of the result.
        CommandText &= " FROM tblHardgoodRecipes INNER JOIN"
        CommandText &= " qryHardgoodItems ON tblHardgoodRecipes.Type = qryHardgoodItems.Type AND"
        CommandText &= " tblHardgoodRecipes.HardgoodId = qryHardgoodItems.HardgoodId"
        CommandText &= " WHERE HardgoodRecipeId = " & HardgoodRecipeId.ToString

        ConnectionDB.Open()
        CommandDB.Connection = ConnectionDB
        CommandDB.CommandText = CommandText

        Try

            DataReaderDB = CommandDB.ExecuteReader

            While DataReaderDB.Read

                Dim HardgoodComponent As ThinHardgoodComponent
                HardgoodComponent = LoadThinHardgoodComponent(DataReaderDB)
                HardgoodComponents.Add(HardgoodComponent)

            End While

        Catch ex As Exception

            HardgoodComponents = Nothing

        Finally

            If DataReaderDB IsNot Nothing Then
                If Not DataReaderDB.IsClosed Then
                    DataReaderDB.Close()
                    DataReaderDB.Dispose()
                End If
            End If

            ConnectionDB.Close()
            ConnectionDB.Dispose()
            CommandDB.Dispose()
        End Try

        Return HardgoodComponents
    End Function

    ''' <summary>
    ''' Loads a single line of a recipe, selected by recipe id, hardgood id and type.
    ''' </summary>
    Public Function GetHardgoodRecipe(ByVal HardgoodRecipeId As Integer, ByVal HardgoodId As Integer, ByVal HardgoodType As String) As ThinHardgoodComponent

        Dim ConnectionDB As New SqlConnection(ConnString) ' Connection
        Dim CommandDB As New SqlCommand ' Command
        Dim DataReaderDB As IDataReader
        Dim CommandText As String

        ' Starting from a new component means that when no row matches, a blank component is
        ' returned rather than Nothing. Nothing comes back only when the query throws.
        Dim HardgoodComponent As New ThinHardgoodComponent

        CommandText = "SELECT tblHardgoodRecipes.HardgoodRecipeId, tblHardgoodRecipes.Type, tblHardgoodRecipes.HardgoodId, tblHardgoodRecipes.Quantity,"
        CommandText &= " qryHardgoodItems.Code, qryHardgoodItems.Name, tblHardgoodRecipes.DateModified, tblHardgoodRecipes.ForeignId, "
        CommandText &= " tblHardgoodRecipes.OwnerCompanyId, tblHardgoodRecipes.DateTransferred"
        CommandText &= " FROM tblHardgoodRecipes INNER JOIN"
        CommandText &= " qryHardgoodItems ON tblHardgoodRecipes.Type = qryHardgoodItems.Type AND"
        CommandText &= " tblHardgoodRecipes.HardgoodId = qryHardgoodItems.HardgoodId"
        CommandText &= " WHERE HardgoodRecipeId = " & HardgoodRecipeId.ToString
        ' The type name is embedded through FormatSQLString, while both ids are Integers
        ' concatenated as digits.
        CommandText += " AND tblHardgoodRecipes.HardgoodId = " + HardgoodId.ToString + " AND tblHardgoodRecipes.Type = " + FormatSQLString(HardgoodType)

        ConnectionDB.Open()
        CommandDB.Connection = ConnectionDB
        CommandDB.CommandText = CommandText

        Try

            DataReaderDB = CommandDB.ExecuteReader

            ' If several rows match, each one overwrites the last, so the final row read is the
            ' one returned.
            While DataReaderDB.Read

                HardgoodComponent = LoadThinHardgoodComponent(DataReaderDB)

            End While

        Catch ex As Exception
            HardgoodComponent = Nothing
        Finally
            If DataReaderDB IsNot Nothing Then
                If Not DataReaderDB.IsClosed Then
                    DataReaderDB.Close()
                    DataReaderDB.Dispose()
                End If
            End If
            ConnectionDB.Close()
            ConnectionDB.Dispose()
            CommandDB.Dispose()
        End Try

        Return HardgoodComponent
    End Function

    ''' <summary>
    ''' Works like the three-argument GetHardgoodRecipe, but filters on the Id column instead of
    ''' HardgoodRecipeId. It has the same blank-component and Nothing-on-failure results.
    ''' </summary>
    Public Function GetHardgoodRecipeById(ByVal Id As Integer, ByVal HardgoodId As Integer, ByVal HardgoodType As String) As ThinHardgoodComponent

        Dim ConnectionDB As New SqlConnection(ConnString) ' Connection
        Dim CommandDB As New SqlCommand ' Command
        Dim DataReaderDB As IDataReader
        Dim CommandText As String
        Dim HardgoodComponent As New ThinHardgoodComponent

        CommandText = "SELECT tblHardgoodRecipes.HardgoodRecipeId, tblHardgoodRecipes.Type, tblHardgoodRecipes.HardgoodId, tblHardgoodRecipes.Quantity,"
        CommandText &= " qryHardgoodItems.Code, qryHardgoodItems.Name, tblHardgoodRecipes.DateModified, tblHardgoodRecipes.ForeignId, "
        CommandText &= " tblHardgoodRecipes.OwnerCompanyId, tblHardgoodRecipes.DateTransferred"
        CommandText &= " FROM tblHardgoodRecipes INNER JOIN"
        CommandText &= " qryHardgoodItems ON tblHardgoodRecipes.Type = qryHardgoodItems.Type AND"
        CommandText &= " tblHardgoodRecipes.HardgoodId = qryHardgoodItems.HardgoodId"
        CommandText &= " WHERE Id = " & Id.ToString
        CommandText += " AND tblHardgoodRecipes.HardgoodId = " + HardgoodId.ToString + " AND tblHardgoodRecipes.Type = " + FormatSQLString(HardgoodType)

        ConnectionDB.Open()
        CommandDB.Connection = ConnectionDB
        CommandDB.CommandText = CommandText

        Try

            DataReaderDB = CommandDB.ExecuteReader

            While DataReaderDB.Read

                HardgoodComponent = LoadThinHardgoodComponent(DataReaderDB)

            End While

        Catch ex As Exception
            HardgoodComponent = Nothing
        Finally
            If DataReaderDB IsNot Nothing Then
                If Not DataReaderDB.IsClosed Then
                    DataReaderDB.Close()
                    DataReaderDB.Dispose()
                End If
            End If


            ConnectionDB.Close()
            ConnectionDB.Dispose()
            CommandDB.Dispose()
        End Try

        Return HardgoodComponent
    End Function

    ''' <summary>
    ''' Runs the GetHardgoodRecipeId stored procedure with a table of recipe lines and returns
    ''' whatever rows the procedure produces.
    ''' </summary>
    Public Function FindHardgoodRecipes(ByVal dtHardgoodRecipes As DataTable, Optional ByVal ContextCommand As System.Data.SqlClient.SqlCommand = Nothing) As DataTable

        Dim ConnectionDB As SqlConnection = Nothing
        Dim CommandDB As SqlCommand
        Dim DataAdapterDB As SqlDataAdapter
        Dim DataTableDB As New DataTable

        ' A command passed in by the caller is reused together with its connection and any
        ' transaction. It is never closed or disposed here, because the caller owns it.
        If ContextCommand Is Nothing Then
            ConnectionDB = New SqlConnection(Me.ConnString) ' Connection
            CommandDB = New SqlCommand
            ConnectionDB.Open()
            CommandDB.Connection = ConnectionDB
        Else
            CommandDB = ContextCommand
        End If

        ' The command's type and text are overwritten, so a shared ContextCommand is left set up
        ' as this stored procedure call afterwards.
        CommandDB.CommandType = System.Data.CommandType.StoredProcedure
        CommandDB.CommandText = "GetHardgoodRecipeId"

        Dim pHardgoodRecipes As SqlParameter
        ' The DataTable is sent as a table-valued parameter. Its columns must match the table type
        ' the procedure declares.
        pHardgoodRecipes = New SqlParameter("@HardgoodRecipe", dtHardgoodRecipes)
        pHardgoodRecipes.Direction = System.Data.ParameterDirection.Input
        pHardgoodRecipes.SqlDbType = System.Data.SqlDbType.Structured

        ' On a reused ContextCommand, this parameter is added next to any parameters the command
        ' already holds.
        CommandDB.Parameters.Add(pHardgoodRecipes)

        DataAdapterDB = New SqlDataAdapter(CommandDB)

        Try

            DataAdapterDB.Fill(DataTableDB)

        Catch ex As Exception

            Throw ex

        Finally
            If ContextCommand Is Nothing Then
                ConnectionDB.Close()
                CommandDB.Dispose()
                ConnectionDB.Dispose()
            End If
        End Try

        Return DataTableDB

    End Function

    ''' <summary>
    ''' Returns the id of an existing recipe whose lines match the given components exactly on type,
    ''' hardgood id and quantity, or -1 when none does.
    ''' </summary>
    Public Function FindHardgoodRecipe(ByVal HardgoodRecipes As HardgoodRecipe, Optional ByVal ContextCommand As System.Data.SqlClient.SqlCommand = Nothing) As Integer

        Dim CommandText As String
        Dim AndConditions As String = ""
        Dim ConnectionDB As SqlConnection = Nothing
        Dim CommandDB As SqlCommand
        Dim DataReaderDB As SqlDataReader = Nothing
        Dim Counter As Integer = 0
        Dim RecipeId As Integer
        Dim checkSum As Integer = 0
        Dim count As Integer = 0
        Dim qty As Integer = 0

        ' Three totals summarise the request: summed quantities, summed hardgood ids, and a type
        ' weight. The weights are Other 1, Cardboard 5, Sleeve 9 and Pick 11, and any other type
        ' adds 0. For example, lines (Cardboard, id 7, qty 2) and (Other, id 3, qty 1) give
        ' checkSum 10, count 6 and qty 3.
        For Each HardgoodComponent As ThinHardgoodComponent In HardgoodRecipes.HardgoodComponents

            qty += HardgoodComponent.Quantity
            checkSum += HardgoodComponent.Hardgood.Id

            Select Case HardgoodComponent.Hardgood.HardgoodType.Name.Trim

                Case "Other"
                    count += 1

                Case "Cardboard"
                    count += 5

                Case "Sleeve"
                    count += 9
                Case "Pick"
                    count += 11
                Case Else
                    count += 0
            End Select

        Next

        ' The first CTE collects every stored recipe line that equals any one requested line. Its
        ' TypeNumber uses the same weights as the loop above, so the sums can be compared.
        CommandText = " WITH tempHardgoodRecipe AS ( "
        CommandText &= " SELECT HardgoodRecipeId, 0 AS rows,Quantity, NULL AS IdsHash, NULL AS identifier, "
        CommandText &= " (CASE Type WHEN 'Other' THEN 1 WHEN 'Cardboard' THEN 5 WHEN 'Sleeve' THEN 9" & vbTab & "WHEN 'Pick' THEN 11 END) AS TypeNumber, Type,HardgoodId "
        CommandText &= " FROM tblHardgoodRecipes WHERE "

        For Each HardgoodComponent As ThinHardgoodComponent In HardgoodRecipes.HardgoodComponents

            Counter += 1

            AndConditions &= "("

            ' Single quotes in the type name are doubled, so a quote stays inside the SQL literal.
            AndConditions &= " LTRIM(Type) = '" & HardgoodComponent.Hardgood.HardgoodType.Name.Trim.Replace("'", "''") & "'"
            AndConditions &= " AND HardgoodId = " & CStr(HardgoodComponent.Hardgood.Id).Trim
            AndConditions &= " AND Quantity = " & CStr(HardgoodComponent.Quantity).Trim
            AndConditions &= ") OR "


        Next

        ' Cutting the last three characters removes the trailing "OR " and keeps the closing
        ' parenthesis. An empty recipe leaves the string empty, and Left with a negative length
        ' throws, so the method fails before reaching the database.
        AndConditions = Microsoft.VisualBasic.Left(AndConditions, Len(AndConditions) - 3)

        CommandText &= AndConditions

        ' The second CTE keeps the recipe ids whose matching lines reproduce all three totals. In
        ' the example, a recipe holding exactly those two lines sums to 10, 6 and 3 and passes.
        CommandText &= "), DistinctHardgoods AS ( SELECT HardgoodRecipeId "
        CommandText &= " FROM tblHardgoodRecipes AS Hardgoods "
        CommandText &= " WHERE Hardgoods.HardgoodRecipeId IN ( "

        CommandText &= "      SELECT tempHardgoodRecipe.HardgoodRecipeId "
        CommandText &= "      FROM tempHardgoodRecipe "
        CommandText &= "      GROUP BY tempHardgoodRecipe.HardgoodRecipeId "
        CommandText &= "      HAVING "
        CommandText &= "              SUM(HardgoodId) = " & checkSum.ToString & " "
        CommandText &= "          AND SUM(TypeNumber) = " & count.ToString & " "
        CommandText &= "          AND SUM(Quantity) = " & qty.ToString

        CommandText &= ")) "

        ' The final count covers every line of each candidate in tblHardgoodRecipes, not only the
        ' matching ones. A candidate with extra lines therefore fails the line-count test. TOP 1
        ' has no ORDER BY, so which qualifying recipe is returned is not fixed.
        CommandText &= " SELECT TOP 1 COUNT(HardgoodRecipeId), HardgoodRecipeId FROM tblHardgoodRecipes WHERE HardgoodRecipeId IN(SELECT HardgoodRecipeId FROM DistinctHardgoods)"
        CommandText &= " GROUP BY HardgoodRecipeId "
        CommandText &= " HAVING COUNT(HardgoodRecipeId) = " & HardgoodRecipes.HardgoodComponents.Count.ToString

        ' The command is obtained the same way as in FindHardgoodRecipes: a caller's command is
        ' reused and left open, otherwise a private connection is opened.
        If ContextCommand Is Nothing Then
            ConnectionDB = New SqlConnection(ConnString)
            CommandDB = New SqlCommand
            ConnectionDB.Open()
            CommandDB.Connection = ConnectionDB
        Else
            CommandDB = ContextCommand
        End If

        CommandDB.CommandType = CommandType.Text
        CommandDB.CommandText = CommandText

        Try

            DataReaderDB = CommandDB.ExecuteReader

            If DataReaderDB.Read Then
                ' The id is read by column name. The COUNT column is unnamed and is not read.
                RecipeId = CInt(DataReaderDB("HardgoodRecipeId"))
            Else
                RecipeId = -1
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' Only the reader is closed for a caller's command. That frees the shared connection
            ' for its next statement without closing it.
            If DataReaderDB IsNot Nothing Then
                If Not DataReaderDB.IsClosed Then
                    DataReaderDB.Close()
                End If
            End If
            If ContextCommand Is Nothing Then
                ConnectionDB.Close()
                CommandDB.Dispose()
                ConnectionDB.Dispose()
            End If
        End Try

        Return RecipeId

    End Function

#End Region

End Class

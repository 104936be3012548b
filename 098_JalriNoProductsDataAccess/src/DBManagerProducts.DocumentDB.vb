' Gathers a product, its recipes and their flower and hardgood components into in-memory
' DataTables whose columns come from the structure helpers, and also reads recent product-transfer
' log values. FillProductNewModelDocumentDB drives the work. It owns or borrows a SqlCommand with
' an open connection and transaction, fills the combo, recipe, property-value and box-size rows,
' and passes them under the shared LockThis lock to SaveFlowerRecipes, SaveHardgoodRecipes,
' SaveRecipe and SaveCombo. The same command object is passed ByRef through each step, so the
' Save...DocumentDB methods clear its parameters and text before returning. An id of -1 counts as
' no id: it becomes Nothing when handed to a save call, and child values that hold -1 take their
' owning component's id.
#Region "Imports"

Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports wbfpbe = JalriNo.Products.BusinessEntities
Imports wsfbe = JalriNo.Flowers.BusinessEntities
Imports wshbe = JalriNo.Hardgoods.BusinessEntities
Imports wsgde = JalriNo.General.DataAccess
Imports wsgbe = JalriNo.General.BusinessEntities
Imports wsfda = JalriNo.Flowers.DataAccess
Imports wspbe = JalriNo.Products.BusinessEntities
Imports wpe = JalriNo.Enums

#End Region

Partial Public Class DBManagerProducts
    Inherits DBManagerCommon

#Region "Declarations"

#End Region

#Region "Methods"

#Region "Save Product Functions"

    ''' <summary>
    ''' Builds the combo row first. For each recipe component it then builds the recipe and
    ''' property-value rows, saves the flower and hardgood parts and the recipe, and queues the
    ''' combo recipe and box-size rows. Combo property values come last, and then the combo is saved
    ''' with all queued tables. Ids on the product, the recipes, their flower and hardgood recipes
    ''' and the box sizes are set to -1 along the way.
    ''' </summary>
    Public Function FillProductNewModelDocumentDB(ByVal Product As wbfpbe.Product, Optional ByVal Command As SqlClient.SqlCommand = Nothing) As wbfpbe.Product

        ' _local is True only when this call created the command and connection. Only then does it
        ' commit and dispose them, so a caller that passes its own command keeps ownership of the
        ' connection and transaction.
        Dim _local As Boolean = False
        ' Counts recipe components in loop order, so the combo recipes get SequenceNumber 1, 2, 3
        ' and so on; the number is also written back onto each component.
        Dim _comboRecipeSequence As Integer = 0
        If (Command Is Nothing) Then
            Command = New SqlClient.SqlCommand
            Command.Connection = New SqlConnection(ConnString)
            _local = True
        End If
        Dim _sda As New SqlClient.SqlDataAdapter
        ' A borrowed connection is opened only if it is closed, and a transaction is started only
        ' when the command has none, so an existing outer transaction is joined, not nested.
        If (Command.Connection.State <> ConnectionState.Open) Then Command.Connection.Open()
        If (Command.Transaction Is Nothing) Then Command.Transaction = Command.Connection.BeginTransaction
        Try
            Dim dtCombo As New DataTable("Combo")
            Dim dtComboRecipes As New DataTable("ComboRecipes")
            Dim dtComboRecipeBoxSizes As New DataTable("ComboRecipeBoxSizes")
            Dim dtComboPropertyValues As New DataTable("ComboPropertyValues")
            Dim bulkWithSpecification As Boolean = Product.BulkWithSpecification
            ' The columns come from the structure helpers; the DataTable instances created just
            ' above are replaced here.
            dtCombo = GetComboDataTableStructure()
            dtComboRecipes = GetComboRecipeDataTableStructure()
            dtComboRecipeBoxSizes = GetComboRecipeBoxSizeDataTableStructure()
            dtComboPropertyValues = GetComboPropertyValuesDataTableStructure()
            Dim _dtComboSaved As New DataTable

            'Fill and save Combo DTable format object to save in a batch mode
            'Parent object
            Dim drCombo As DataRow = FillComboDataRow(Product, dtCombo, Command)
            ' AcceptChanges right after Add moves the row from Added to Unchanged; the same
            ' pattern follows every Add below.
            dtCombo.Rows.Add(drCombo)
            dtCombo.AcceptChanges()

            'Save ComboRecipes, an Individual Bunch(thin recipe)
            For Each RecipeComponent As wbfpbe.ThinRecipeComponent In Product.RecipeComponents

                Dim dtRecipeSaved As New DataTable
                Dim dtRecipesSpecifications As New DataTable
                Dim dtRecipePropertyValuesSaved As New DataTable
                Dim dtFlowerRecipeSaved As New DataTable
                Dim dtHardgoodRecipeSaved As New DataTable

                'Fill and save ComboRecipe and ComboRecipeBoxSizes DTable format object to save in a batch mode
                dtRecipeSaved = GetRecipeDataTableStructure()
                dtRecipePropertyValuesSaved = GetRecipePropertyValuesDataTableStructure()

                'Save all recipes
                Dim Recipe As wbfpbe.Recipe = RecipeComponent.Recipe
                Dim drRecipeSaved As DataRow = FillRecipeDataRow(Recipe, dtRecipeSaved)
                ' The component's Quantity goes into the recipe row's Pack column and, below, into
                ' the combo recipe row's Quantity.
                drRecipeSaved("Pack") = RecipeComponent.Quantity


                'Save each PropertyValue ***************************************************
                For Each RecPropFor As wbfpbe.RecipePropertyValue In Recipe.RecipePropertyValues
                    ' In Visual Basic a Nothing string compares equal to "", so both empty and
                    ' Nothing values are skipped.
                    If RecPropFor.Value <> "" Then

                        ' Each kept value takes the recipe's current Id before its row is filled;
                        ' for a recipe without a stored id that is still -1.
                        RecPropFor.RecipeId = Recipe.Id
                        Dim drRecipePropertyValuesSaved As DataRow = FillRecipePropertyValueDataRow(RecPropFor, dtRecipePropertyValuesSaved)
                        dtRecipePropertyValuesSaved.Rows.Add(drRecipePropertyValuesSaved)
                        dtRecipePropertyValuesSaved.AcceptChanges()
                    End If
                Next
                '***************************************************************************

                'Save flower recipe into document database
                SyncLock LockThis

                    ' The flower and hardgood parts are saved before the recipe row is added. Any
                    ' other block that locks on LockThis waits until these calls finish.
                    dtFlowerRecipeSaved = SaveFlowerRecipes(Recipe, Command, _sda)
                    dtHardgoodRecipeSaved = SaveHardgoodRecipes(Recipe, Command, _sda)

                End SyncLock

                'Save recipe into document database
                drRecipeSaved("FlowerRecipeId") = -1
                ' After the component saves, the row's FlowerRecipeId and the ids of both
                ' sub-recipes on the entity are set to -1, whatever value they held before.
                Recipe.FlowerRecipe.Id = -1
                Recipe.HardgoodRecipe.Id = -1

                'Save recipes
                Command.CommandType = CommandType.Text
                ' IsRainbowProduct is copied only when it has a value; otherwise the column keeps
                ' what FillRecipeDataRow or the table structure put there.
                If Not IsNothing(Product.IsRainbowProduct) Then
                    drRecipeSaved("IsRainbowProduct") = Product.IsRainbowProduct
                End If
                dtRecipeSaved.Rows.Add(drRecipeSaved)
                dtRecipeSaved.AcceptChanges()
                Dim RecipeId As Integer? = Nothing
                ' A Recipe.Id of -1 reaches SaveRecipe as Nothing, and any other id is passed
                ' unchanged; for example Id 57 is passed as 57.
                If Recipe.Id <> -1 Then RecipeId = Recipe.Id
                SyncLock LockThis

                    dtRecipesSpecifications = SaveRecipe(RecipeId, dtRecipeSaved, dtRecipePropertyValuesSaved, Command, _sda)

                End SyncLock

                'Save Combo Recipe
                Dim drComboRecipe As DataRow = dtComboRecipes.NewRow
                ' Once SaveRecipe returns, both the combo recipe row and the recipe entity carry
                ' -1 as the recipe id.
                drComboRecipe("RecipeId") = -1
                Recipe.Id = -1
                drComboRecipe("Quantity") = RecipeComponent.Quantity
                _comboRecipeSequence += 1
                RecipeComponent.SequenceNumber = _comboRecipeSequence
                drComboRecipe("SequenceNumber") = RecipeComponent.SequenceNumber
                dtComboRecipes.Rows.Add(drComboRecipe)
                dtComboRecipes.AcceptChanges()

                'Save each recipe BoxSizes
                For Each ComboRecipeBoxSize As wbfpbe.ComboRecipeBoxSize In RecipeComponent.ComboRecipeBoxSizes
                    ' Box-size rows from every recipe component go into the one
                    ' dtComboRecipeBoxSizes table; the ComboRecipeId of each entity is set to -1
                    ' before its row is filled.
                    ComboRecipeBoxSize.ComboRecipeId = -1
                    Dim drComboRecipeBoxSize As DataRow = FillComboRecipeBoxSizeDataRow(ComboRecipeBoxSize, dtComboRecipeBoxSizes)
                    dtComboRecipeBoxSizes.Rows.Add(drComboRecipeBoxSize)
                    dtComboRecipeBoxSizes.AcceptChanges()
                Next


            Next

            'Save ComboPropertyValues
            For Each ComboPropertyValue As wbfpbe.ComboPropertyValue In Product.ComboPropertyValues
                ' Blank or Nothing values are skipped. Kept rows get -1 for Id and ComboId and
                ' take their sequence number and property id from the entity.
                If ComboPropertyValue.Value <> "" Then
                    Dim drComboPropertyValue As DataRow = dtComboPropertyValues.NewRow
                    drComboPropertyValue("Id") = -1
                    drComboPropertyValue("SequenceNumber") = ComboPropertyValue.SequenceNumber
                    drComboPropertyValue("ComboId") = -1
                    drComboPropertyValue("ComboPropertyId") = ComboPropertyValue.ComboProperty.Id
                    drComboPropertyValue("Value") = ComboPropertyValue.Value
                    dtComboPropertyValues.Rows.Add(drComboPropertyValue)
                    dtComboPropertyValues.AcceptChanges()
                End If
            Next


            ' ComboId is Nothing when the product's Id is -1 and that Id otherwise; Product.Id 12
            ' passes 12.
            Dim ComboId As Integer? = Nothing
            If (Product.Id <> -1) Then
                ComboId = Product.Id
            End If
            SyncLock LockThis
                ' All four tables go in one call, together with the BulkWithSpecification flag
                ' read from the product at the start.
                _dtComboSaved = SaveCombo(ComboId, _
                                                     dtCombo, _
                                                     dtComboRecipes, _
                                                     dtComboRecipeBoxSizes, _
                                                     dtComboPropertyValues, _
                                                     Command, _
                                                     _sda, _
                                                    bulkWithSpecification)
            End SyncLock

            'Save Combo structure
            Product.Id = -1
            'Update the latest version date
            If Product.Identifier IsNot Nothing Then
                ' DateModified becomes today's date at midnight by the local clock, and only for
                ' products that have an Identifier.
                Product.DateModified = Now().Date
            End If
            ' When the command was passed in by the caller, nothing is committed here.
            If _local Then
                Command.Transaction.Commit()
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' For a command owned by this call, closing the connection and disposing the
            ' transaction discard any work not yet committed, which is the case when an exception
            ' was thrown before the commit.
            If _local Then
                Command.Connection.Close()
                If (Command.Transaction IsNot Nothing) Then Command.Transaction.Dispose()
                Command.Connection.Dispose()
                Command.Dispose()
            End If
        End Try
        ' Returns the same Product instance it was given, now carrying the ids, sequence numbers
        ' and date set above.
        Return Product
    End Function


    ''' <summary>
    ''' Prepares a recipe's flower components. It assigns missing sequence numbers, fills an empty
    ''' Flower Code, and builds the property-value, substitution and condition rows for each
    ''' component, writing the component's id into child entities that hold -1.
    ''' </summary>
    Public Function SaveFlowerRecipesDocumentDB(ByVal Recipe As wbfpbe.Recipe, ByRef Command As SqlClient.SqlCommand, ByRef Adapter As SqlClient.SqlDataAdapter) As DataTable

        Dim dtFlowerRecipeSaved As New DataTable
        Dim dtFlowerRecipesSpecifications As New DataTable
        Dim dtFlowerRecipeSaved2 As New DataTable("FlowersRecipe")
        Dim dtFlowerRecipePropertyValuesSaved As New DataTable("FlowerRecipePropertyValues")
        Dim dtFlowerRecipeSubstitutionsSaved As New DataTable("FlowerRecipeSubstitutions")
        Dim dtFlowerRecipeConditionsSaved As New DataTable("FlowerRecipeConditions")
        Dim _sequenceNumber As Integer = 0
        Dim _indexColorFlower As Integer? = Nothing
        Dim _indexBaseColorFlower As Integer? = Nothing

        'Save a flower recipe
        dtFlowerRecipeSaved2 = GetFlowerRecipeDataTableStructure()
        dtFlowerRecipePropertyValuesSaved = GetFlowerRecipePropertyValuesDataTableStructure()
        dtFlowerRecipeSubstitutionsSaved = GetFlowerRecipeSubstitutionsDataTableStructure()
        dtFlowerRecipeConditionsSaved = GetFlowerRecipeConditionsDataTableStructure()

        'Save all recipes
        For Each FlowerComponent As wsfbe.ThinFlowerComponent In Recipe.FlowerRecipe.FlowerComponents
            _sequenceNumber += 1
            ' A component with a negative SequenceNumber takes its 1-based position in the list,
            ' so a third component holding -1 becomes 3.
            If FlowerComponent.SequenceNumber < 0 Then FlowerComponent.SequenceNumber = _sequenceNumber
            ' IIf yields Nothing for a negative Id, so HasValue is True only for an Id of 0 or
            ' more; the first such component sets _indexColorFlower to the flower recipe's Id.
            If CType(IIf(FlowerComponent.Id < 0, Nothing, FlowerComponent.Id), Integer?).HasValue Then
                If _indexColorFlower Is Nothing Then _indexColorFlower = Recipe.FlowerRecipe.Id
            End If
        Next
        ' When no component had an id, the recipe's own Id is used unless it is -1, so the value
        ' stays Nothing only when both are missing.
        If _indexColorFlower Is Nothing And _
                Recipe.FlowerRecipe.Id <> -1 Then _indexColorFlower = Recipe.FlowerRecipe.Id

        Dim _indexDatatable As Integer = 0
        ' Copies Id from each row onto the component with the same SequenceNumber. drt is an
        ' Object, so the Id assignment is resolved at run time through late binding.
        For Each row As DataRow In dtFlowerRecipeSaved.Rows
            Dim drt As Object = (From item In Recipe.FlowerRecipe.FlowerComponents _
                Where item.SequenceNumber = row("SequenceNumber") Select item).FirstOrDefault
            drt.Id = row("Id")
        Next

        For Each FlowerComponent As wsfbe.ThinFlowerComponent In Recipe.FlowerRecipe.FlowerComponents
            'Save each PropertyValue ***************************************************
            For intIndex As Integer = 0 To FlowerComponent.FlowerRecipePropertyValues.Count - 1
                ' The &amp; entity is turned back into & before the blank check and the save.
                ' A Value of Nothing makes Replace throw, so every property value needs a
                ' string.
                FlowerComponent.FlowerRecipePropertyValues.Item(intIndex).Value = FlowerComponent.FlowerRecipePropertyValues.Item(intIndex).Value.Replace("&amp;", "&")
                Dim recipePropertyValue As wsfbe.FlowerRecipePropertyValue = FlowerComponent.FlowerRecipePropertyValues.ElementAt(intIndex)
                ' An empty Flower Code is generated from the flower's type, grade and color ids
                ' and its variety id, with fixed stem packaging QN and long type COMM. The variety
                ' id is -1 when there is no variety or when the variety's Id is -1.
                If recipePropertyValue.FlowerRecipeProperty.Name = "Flower Code" Then
                    If String.IsNullOrEmpty(recipePropertyValue.Value) Then
                        Dim _burLongType As String = "COMM"
                        Dim _burStemPackaging As String = "QN"
                        Dim _jalreRiaCodeForQueens As String = ""
                        Dim _burVarietyId As Integer = -1
                        If FlowerComponent.Flower.Variety IsNot Nothing Then
                            If FlowerComponent.Flower.Variety.Id <> -1 Then
                                _burVarietyId = FlowerComponent.Flower.Variety.Id
                            End If
                        End If
                        _jalreRiaCodeForQueens = GetJalreRiaFlowerCodeForQueens(FlowerComponent.Flower.Type.Id, FlowerComponent.Flower.Grade.Id, FlowerComponent.Flower.Color.Id, _burVarietyId, _burStemPackaging, _burLongType)
                        ' The generated code is stored on the entity, so if it comes back empty
                        ' the value stays empty and is skipped below.
                        recipePropertyValue.Value = _jalreRiaCodeForQueens
                    End If

                End If

                If Not String.IsNullOrEmpty(recipePropertyValue.Value) Then

                    ' A value not yet tied to a component takes the component's Id, which may be
                    ' the one copied from the saved rows above.
                    If recipePropertyValue.FlowerRecipeId = -1 Then recipePropertyValue.FlowerRecipeId = FlowerComponent.Id

                    Dim drFlowerRecipePropertyValueSaved As DataRow = FillFlowerRecipePropertyValueDataRow(recipePropertyValue, dtFlowerRecipePropertyValuesSaved)
                    dtFlowerRecipePropertyValuesSaved.Rows.Add(drFlowerRecipePropertyValueSaved)
                    dtFlowerRecipePropertyValuesSaved.AcceptChanges()

                End If
            Next
            '***************************************************************************

            'Save each FlowerRecipeSubstitutions ***************************************
            For Each RecipeSubstitution As wsfbe.FlowerRecipeSubstitution In FlowerComponent.FlowerRecipeSubstitutions
                ' Substitutions whose flower type has Id -1 are dropped.
                If RecipeSubstitution.FlowerType.Id <> -1 Then
                    If RecipeSubstitution.FlowerRecipeId = -1 Then RecipeSubstitution.FlowerRecipeId = FlowerComponent.Id
                    Dim drFlowerRecipeSubstitution As DataRow = FillFlowerRecipeSubstitutionDataRow(RecipeSubstitution, dtFlowerRecipeSubstitutionsSaved)
                    dtFlowerRecipeSubstitutionsSaved.Rows.Add(drFlowerRecipeSubstitution)
                    dtFlowerRecipeSubstitutionsSaved.AcceptChanges()
                End If
            Next
            '***************************************************************************

            'Save each FlowerRecipeConditions ***************************************
            For Each FlowerRecipeCondition As wsfbe.FlowerRecipeCondition In FlowerComponent.FlowerRecipeConditions
                ' A condition is kept only when it names a color or a variety and also has a
                ' condition type.
                If FlowerRecipeCondition.FlowerColor.Id <> -1 Or FlowerRecipeCondition.FlowerVariety.Id <> -1 Then
                    If FlowerRecipeCondition.ProductComponentConditionType.Id <> -1 Then
                        If FlowerRecipeCondition.FlowerRecipeId = -1 Then FlowerRecipeCondition.FlowerRecipeId = FlowerComponent.Id
                        Dim drFlowerRecipeCondition As DataRow = FillFlowerRecipeConditionDataRow(FlowerRecipeCondition, dtFlowerRecipeConditionsSaved)
                        dtFlowerRecipeConditionsSaved.Rows.Add(drFlowerRecipeCondition)
                        dtFlowerRecipeConditionsSaved.AcceptChanges()
                    End If
                End If
            Next
            '***************************************************************************

        Next

        'Insert values in database
        Command.Parameters.Clear()
        ' The command is shared across the whole product save, so its parameters and text are
        ' cleared for the next step.
        Command.CommandText = ""
        Return dtFlowerRecipeSaved

    End Function

    ''' <summary>
    ''' Prepares a recipe's hardgood components. Unnumbered components get new sequence numbers
    ''' above the highest in use, each component gets a row, and the property-value rows are
    ''' renumbered across the whole recipe.
    ''' </summary>
    Public Function SaveHardgoodRecipesDocumentDB(ByVal Recipe As wbfpbe.Recipe, ByRef Command As SqlClient.SqlCommand, ByRef Adapter As SqlClient.SqlDataAdapter) As DataTable

        Dim dtHardgoodRecipeSaved As New DataTable
        Dim dtHardgoodRecipeSaved2 As New DataTable("HardgoodRecipes")
        Dim _sequenceNumberHard As Integer = 0
        Dim dtHardgoodRecipePropertyValuesSaved As New DataTable("HardgoodRecipePropertyValues")
        Dim dtHardgoodRecipesSpecifications As New DataTable
        Dim _indexColorHard As Integer? = Nothing
        Dim _indexBaseColorHard As Integer? = Nothing
        dtHardgoodRecipeSaved2 = GetHardgoodRecipeDataTableStructure()
        dtHardgoodRecipePropertyValuesSaved = GetHardgoodRecipePropertyValuesDataTableStructure()
        Dim _sequenceNumberProperty As Integer = 0

        'Save all recipes
        For Each HardgoodComponent As wshbe.ThinHardgoodComponent In Recipe.HardgoodRecipe.HardgoodComponents
            ' This first pass finds the highest sequence number in use. It starts from 0, so
            ' negative numbers never raise it.
            If HardgoodComponent.SequenceNumber > _sequenceNumberProperty Then
                _sequenceNumberProperty = HardgoodComponent.SequenceNumber
            End If
        Next

        For Each HardgoodComponent As wshbe.ThinHardgoodComponent In Recipe.HardgoodRecipe.HardgoodComponents
            _sequenceNumberHard += 1
            'Save a hardgood recipe
            If HardgoodComponent.SequenceNumber < 0 Then
                'In specification creation in the insert combo cases
                _sequenceNumberProperty += 1
                ' Unnumbered components are placed after the highest existing number: with
                ' existing numbers 1 and 3, two components at -1 become 4 and 5. The flower method
                ' uses list position instead.
                HardgoodComponent.SequenceNumber = _sequenceNumberProperty
            End If
            ' A negative Id becomes Nothing, so the row gets no id value for a component without a
            ' stored id.
            Dim _hardgoodRecipeIs As Integer? = IIf(HardgoodComponent.Id < 0, Nothing, HardgoodComponent.Id)
            ' The values are added by position, so their order must match the columns from
            ' GetHardgoodRecipeDataTableStructure.
            dtHardgoodRecipeSaved2.Rows.Add(_hardgoodRecipeIs, HardgoodComponent.SequenceNumber, HardgoodComponent.Hardgood.HardgoodType.Name, HardgoodComponent.Hardgood.Id, HardgoodComponent.Quantity)
            ' _indexColorHard keeps the first component id that is not negative.
            If _hardgoodRecipeIs IsNot Nothing Then
                If _indexColorHard Is Nothing Then _indexColorHard = _hardgoodRecipeIs
            End If
        Next

        Command.Parameters.Clear()
        Command.CommandText = ""

        For Each row As DataRow In dtHardgoodRecipeSaved.Rows
            ' Rows are matched to components by SequenceNumber converted to Integer; a row with no
            ' matching component is skipped by the Nothing check.
            Dim _indexDatatable As Integer = Convert.ToInt32(row("SequenceNumber"))
            Dim drt As Object = (From item In Recipe.HardgoodRecipe.HardgoodComponents _
                Where item.SequenceNumber = _indexDatatable Select item).FirstOrDefault
            If (Not drt Is Nothing) Then drt.Id = row("Id")

        Next

        For Each HardgoodRecipeComponent As wshbe.ThinHardgoodComponent In Recipe.HardgoodRecipe.HardgoodComponents
            'Save each PropertyValue
            For Each RecipePropertyValue As wshbe.HardgoodRecipePropertyValue In HardgoodRecipeComponent.HardgoodRecipePropertyValues
                ' The &amp; entity is turned back into & before saving. A Value of Nothing
                ' makes Replace throw.
                RecipePropertyValue.Value = RecipePropertyValue.Value.Replace("&amp;", "&")
                ' Blank values are skipped only after the &amp; replacement.
                If RecipePropertyValue.Value <> "" Then

                    ' A value not yet tied to a component takes that component's Id.
                    If RecipePropertyValue.HardgoodRecipeId = -1 Then RecipePropertyValue.HardgoodRecipeId = HardgoodRecipeComponent.Id

                    Dim drHardgoodRecipePropertyValuesSaved As DataRow = FillHardgoodRecipePropertyValueDataRow(RecipePropertyValue, dtHardgoodRecipePropertyValuesSaved)
                    dtHardgoodRecipePropertyValuesSaved.Rows.Add(drHardgoodRecipePropertyValuesSaved)
                    dtHardgoodRecipePropertyValuesSaved.AcceptChanges()
                End If
            Next
        Next

        ' The property-value rows are renumbered 1, 2, 3 in the order they were added, across all
        ' components, replacing the numbers the fill helper wrote. No AcceptChanges follows, so
        ' these rows end in the Modified state.
        Dim _newSequenceNumber As Integer = 1
        For Each row As DataRow In dtHardgoodRecipePropertyValuesSaved.Rows
            row("SequenceNumber") = _newSequenceNumber
            _newSequenceNumber += 1
        Next

        'Insert values in database
        Command.Parameters.Clear()
        Command.CommandText = ""
        Return dtHardgoodRecipeSaved

    End Function


    ''' <summary>
    ''' Clears the shared command's parameters and text and returns a new DataTable with no columns
    ''' or rows, whatever tables are passed in.
    ''' </summary>
    Public Function SaveRecipeDocumentDB(ByVal RecipeId As Integer?, _
                                      ByVal dtRecipe As DataTable, _
                                      ByVal dtRecipePropertyValues As DataTable, _
                                      ByRef Command As SqlClient.SqlCommand, _
                                      ByRef Adapter As SqlClient.SqlDataAdapter) As DataTable

        Dim dtRecipeSaved As New DataTable
        'Save Combos
        Command.Parameters.Clear()
        Command.CommandText = ""

        Return dtRecipeSaved

    End Function

    ''' <summary>
    ''' Like SaveRecipeDocumentDB, this resets the shared command and returns a new DataTable with
    ''' no columns or rows.
    ''' </summary>
    Public Function SaveComboDocumentDB(ByVal ComboId As Integer?, _
                                      ByVal dtCombo As DataTable, _
                                      ByVal dtComboRecipes As DataTable, _
                                      ByVal dtComboRecipeBoxSizes As DataTable, _
                                      ByVal dtComboPropertyValues As DataTable, _
                                      ByRef Command As SqlClient.SqlCommand, _
                                      ByRef Adapter As SqlClient.SqlDataAdapter, _
                                      ByVal BulkWithSpecification As Boolean) As DataTable
        Dim dtComboSaved As New DataTable
        'Save Combos
        Command.Parameters.Clear()
        Command.CommandText = ""
        Return dtComboSaved
    End Function

    ''' <summary>
    ''' Returns the distinct Value entries logged within the past hour for the event-log recipient
    ''' named ProductsTransfer.
    ''' </summary>
    Public Function GetCentralProductsTransferLog() As DataTable
        Dim _strSQL As String
        Dim cnNW As New SqlConnection(ConnString)
        Dim cmdNW As New SqlClient.SqlCommand
        Dim _sql As String = ""
        'Get EventLogRecipientId
        _sql = " SELECT  EventLogRecipientId FROM tbleventlogrecipients"
        _sql += " WHERE Name = " + DBManagerCommon.FormatSQLString("ProductsTransfer")
        cnNW.Open()
        cmdNW.Connection = cnNW
        cmdNW.CommandText = _sql
        Try
            ' ExecuteScalar returns the first column of the first row. If no recipient matches, it
            ' returns Nothing and Integer.Parse throws, so the recipient row must exist.
            Dim _eventLogRecipientIdProductsTransfer As Integer = Integer.Parse(cmdNW.ExecuteScalar())
            'Get log table
            _strSQL = " SELECT DISTINCT(tblEventLogItems.Value) FROM  tblEventLogItems"
            ' The id is an Integer, so only digits and an optional sign are joined into the SQL
            ' text.
            _strSQL += " WHERE tblEventLogItems.EventLogRecipientId = " + _eventLogRecipientIdProductsTransfer.ToString
            ' Both the current time and logdatetime pass through the same dbo function before the
            ' comparison, so the window is measured in adjusted time. With an adjusted now of
            ' 14:30, entries adjusted to 13:30 or later are returned.
            _strSQL += " AND DATEADD(hh,-1,[dbo].[GetDateApplyingOffsetTimeZone](getdate())) <= [dbo].[GetDateApplyingOffsetTimeZone](logdatetime)"
            ' The Finally block runs after GetDataTable returns, closing and disposing the
            ' connection and the command.
            Return MyBase.GetDataTable(_strSQL, cmdNW)
        Catch ex As Exception
            Throw ex
        Finally
            cnNW.Close()
            cmdNW.Dispose()
            cnNW.Dispose()
        End Try
    End Function

#End Region

#End Region

End Class

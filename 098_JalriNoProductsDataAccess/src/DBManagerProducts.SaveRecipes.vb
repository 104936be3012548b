' Saves recipe parts through stored procedures, all run on one SqlCommand and SqlDataAdapter that
' callers pass in. Reading ServerVersion throws unless that command's connection is already open.
' The flower and hardgood methods turn a Recipe's components into DataTables and run a first
' procedure that returns Id and SequenceNumber rows. They write those Ids back onto the
' components, and only then build the property value, substitution and condition rows that point
' at those Ids for a second procedure. SaveRecipe and SaveCombo send tables the caller has already
' built, and every call clears the parameters and command text afterwards so the next call starts
' empty.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Exceptions
Imports JalriNo.Enums
Imports System.Text
Imports System.Data.SqlClient
Imports JalriNo.Tools
Imports System.IO
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess

Partial Public Class DBManagerProducts
    Inherits Common.DataAccess.DBManagerCommon




#Region "Recipe"

    ''' <summary>
    ''' Saves the flower components of Recipe.FlowerRecipe and their extra rows in two procedure
    ''' calls. It changes the components in place: new components get sequence numbers and server
    ''' Ids, and empty Flower Code values are filled in. It returns the table from the first call.
    ''' </summary>
    Public Function SaveFlowerRecipes(ByVal Recipe As Recipe, ByRef Command As SqlCommand, ByRef Adapter As SqlDataAdapter) As DataTable
        ' Receives the SequenceNumber and Id rows from SaveFlowerRecipes; it is also the value
        ' returned at the end.
        Dim NewFlowerRecipesIds As New DataTable
        Dim NewFlowerRecipePropertyValues As New DataTable
        Dim dtFlowerRecipe As New DataTable("FlowersRecipe")
        Dim dtFlowerRecipePropertyValues As New DataTable("FlowerRecipePropertyValues")
        Dim dtFlowerRecipeSubstitutions As New DataTable("FlowerRecipeSubstitutions")
        Dim dtFlowerRecipeConditions As New DataTable("FlowerRecipeConditions")
        Dim I As Integer = 0
        Dim FlowerRecipeId As Integer? = Nothing
        Dim RecipeId As Integer? = Nothing

        ' Each New table above is replaced by the structure its Get...Structure method builds, so
        ' the flower table's column order must match the eight values passed to Rows.Add below.
        dtFlowerRecipe = Me.GetFlowerRecipeDataTableStructure() 'Dt que tiene el type del flower recipe...
        dtFlowerRecipePropertyValues = Me.GetFlowerRecipePropertyValuesDataTableStructure()
        dtFlowerRecipeSubstitutions = Me.GetFlowerRecipeSubstitutionsDataTableStructure()
        dtFlowerRecipeConditions = Me.GetFlowerRecipeConditionsDataTableStructure()

        Dim RecipeSequenceNumber As Integer = 0

        For Each item As ThinFlowerComponent In Recipe.FlowerRecipe.FlowerComponents
            ' The next free number is recomputed on each pass, so a component that was just
            ' numbered raises the maximum for the next one. Example: 1, -1, -1 become 1, 2, 3. For
            ' -1, -1 the maximum is -1, giving 0, which is forced to 1, then 2. An empty list
            ' never reaches Max.
            RecipeSequenceNumber = Recipe.FlowerRecipe.FlowerComponents.Select(Function(c) c.SequenceNumber).Max() + 1
            If RecipeSequenceNumber <= 0 Then RecipeSequenceNumber = 1
            If item.SequenceNumber < 0 Then item.SequenceNumber = RecipeSequenceNumber

            ' A negative Id marks a component not yet stored, and it goes into the row as a null
            ' Id. IIf evaluates both branches, which has no side effects here.
            Dim nullableId As Integer? = IIf(item.Id < 0, _
                                   Nothing, _
                                   CType(item.Id, Integer?))

            dtFlowerRecipe.Rows.Add( _
            nullableId, _
            item.SequenceNumber, _
            item.Flower.Type.Id, _
            item.Flower.Grade.Id, _
            item.Flower.Color.Id, _
            item.Flower.Variety.Id, _
            item.Quantity, _
            item.GramsPerStem _
            )
            ' As soon as any component already has an Id, FlowerRecipeId takes
            ' Recipe.FlowerRecipe.Id as it is, even when that is -1.
            If nullableId.HasValue Then
                If Not FlowerRecipeId.HasValue Then FlowerRecipeId = Recipe.FlowerRecipe.Id
            End If

        Next item
        ' With no stored component, the flower recipe's own Id is still used unless it is -1. So
        ' FlowerRecipeId stays null only when that Id is -1 and every component Id is negative.
        If Not FlowerRecipeId.HasValue And Recipe.FlowerRecipe.Id <> -1 Then
            FlowerRecipeId = CInt(Recipe.FlowerRecipe.Id)
        End If

        With Command
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SaveFlowerRecipes"

            ' For every build of server version 09 the table is sent as an XML string with its
            ' schema, columns written as attributes, instead of as a table-valued parameter. This
            ' branch also sends @RecipeId, which the other branch does not. Changing ColumnMapping
            ' alters the table's columns for any later use.
            If Command.Connection.ServerVersion.StartsWith("09.") Then
                For Each col As DataColumn In dtFlowerRecipe.Columns
                    col.ColumnMapping = MappingType.Attribute
                Next
                Dim ztb As New StringBuilder("")
                Dim ts As New StringWriter(ztb)

                ' WriteSchema puts the inline XSD ahead of the row elements in the same string, so
                ' the column types travel with the data.
                dtFlowerRecipe.WriteXml(ts, System.Data.XmlWriteMode.WriteSchema)

                Dim m_blob As SqlClient.SqlParameter = Command.CreateParameter
                m_blob.ParameterName = "@dataset"
                m_blob.DbType = DbType.String
                m_blob.Value = ztb.ToString

                Command.Parameters.Add(m_blob)


                Dim p_flower_recipe_id As SqlClient.SqlParameter = Command.CreateParameter
                p_flower_recipe_id.ParameterName = "@FlowerRecipeId"
                p_flower_recipe_id.DbType = DbType.Int32
                ' A missing id is sent as DBNull, because a parameter whose Value is Nothing is
                ' treated as not supplied rather than as SQL NULL.
                If FlowerRecipeId.HasValue Then
                    p_flower_recipe_id.Value = FlowerRecipeId
                Else
                    p_flower_recipe_id.Value = DBNull.Value
                End If
                Command.Parameters.Add(p_flower_recipe_id)

                ' Only positive recipe Ids are sent; 0 and negative values go as DBNull.
                If Recipe.Id > 0 Then RecipeId = Recipe.Id
                Dim p_recipe_id As SqlClient.SqlParameter = Command.CreateParameter
                p_recipe_id.ParameterName = "@RecipeId"
                p_recipe_id.DbType = DbType.Int32
                If RecipeId.HasValue Then
                    p_recipe_id.Value = RecipeId
                Else
                    p_recipe_id.Value = DBNull.Value
                End If
                Command.Parameters.Add(p_recipe_id)
            Else
                If FlowerRecipeId.HasValue Then
                    .Parameters.AddWithValue("@FlowerRecipeId", FlowerRecipeId)
                Else
                    .Parameters.AddWithValue("@FlowerRecipeId", DBNull.Value)
                End If
                ' AddWithValue with a DataTable makes a structured parameter, and its columns are
                ' matched by position to the table type the procedure declares.
                .Parameters.AddWithValue("@FlowerRecipes", dtFlowerRecipe)
            End If
            ' Fill runs the procedure and loads its first result set; the loop below reads
            ' SequenceNumber and Id columns from it.
            Adapter.SelectCommand = Command
            Adapter.Fill(NewFlowerRecipesIds)

            ' Clearing is needed because the same Command runs the second procedure below and is
            ' used again by later callers, which would otherwise resend these parameters.
            .Parameters.Clear()
            .CommandText = ""
        End With

        Dim R As Integer = 0

        For Each NewFlowerRecipesIdsDataRow As DataRow In NewFlowerRecipesIds.Rows
            ' Server Ids are matched back by SequenceNumber, which is why every component got a
            ' number first. A returned number that matches no component makes FirstOrDefault give
            ' Nothing, and the assignment throws. With duplicate numbers, only the first match is
            ' updated.
            Recipe.FlowerRecipe.FlowerComponents.Where(Function(c) c.SequenceNumber = NewFlowerRecipesIdsDataRow("SequenceNumber")).FirstOrDefault.Id = NewFlowerRecipesIdsDataRow("Id")
        Next

        'Now handle the recipe property values...
        For Each FlowerComponent As ThinFlowerComponent In Recipe.FlowerRecipe.FlowerComponents
            ' The index and ElementAt at the same position address the same property value object,
            ' so the cleaned Value is what FRPVN sees.
            For Propertypos As Integer = 0 To FlowerComponent.FlowerRecipePropertyValues.Count - 1
                ' In VB, comparing with vbNullString is also true for "", so both Nothing and
                ' empty become "". Other values have "&amp;" turned back into "&", one level only.
                If FlowerComponent.FlowerRecipePropertyValues(Propertypos).Value = vbNullString Then
                    FlowerComponent.FlowerRecipePropertyValues(Propertypos).Value = ""
                Else
                    FlowerComponent.FlowerRecipePropertyValues(Propertypos).Value = FlowerComponent.FlowerRecipePropertyValues(Propertypos).Value.Replace("&amp;", "&")
                End If
                Dim FRPVN As FlowerRecipePropertyValue = FlowerComponent.FlowerRecipePropertyValues.ElementAt(Propertypos)
                ' An empty Flower Code is generated from the flower's type, grade, color and
                ' variety ids, using -1 for the variety when it is absent, plus two fixed code
                ' arguments. The result is stored back on the property value.
                If FRPVN.FlowerRecipeProperty.Name = "Flower Code" Then
                    If String.IsNullOrEmpty(FRPVN.Value) Then
                        Dim ChiaSubFlowerCodeType As String = "COMM"
                        Dim ChiaSubFlowerCodeFuncer As String = "QN"
                        Dim PropertyFormatedStem As String = ""
                        Dim FlowerVarity As Integer = -1
                        If (Not FlowerComponent.Flower.Variety Is Nothing) Then
                            If FlowerComponent.Flower.Variety.Id <> -1 Then
                                FlowerVarity = FlowerComponent.Flower.Variety.Id
                            End If
                        End If
                        PropertyFormatedStem = Me.GetJalreRiaFlowerCodeForQueens(FlowerComponent.Flower.Type.Id, FlowerComponent.Flower.Grade.Id, FlowerComponent.Flower.Color.Id, FlowerVarity, ChiaSubFlowerCodeFuncer, ChiaSubFlowerCodeType)
                        FRPVN.Value = PropertyFormatedStem
                    End If
                End If
                ' Empty values produce no row, including a Flower Code that the generator also
                ' returned empty.
                If Not String.IsNullOrEmpty(FRPVN.Value) Then
                    ' -1 means the value is not yet tied to a component. The component Id copied
                    ' back from the first call is used, so this loop must run after that copy.
                    If FRPVN.FlowerRecipeId = -1 Then FRPVN.FlowerRecipeId = FlowerComponent.Id
                    Dim DR As DataRow = Me.FillFlowerRecipePropertyValueDataRow(FRPVN, dtFlowerRecipePropertyValues)
                    dtFlowerRecipePropertyValues.Rows.Add(DR)
                    dtFlowerRecipePropertyValues.AcceptChanges()
                End If
            Next
            For Each FlowerRecipeSubstitution As FlowerRecipeSubstitution In FlowerComponent.FlowerRecipeSubstitutions
                ' Substitutions without a flower type are skipped.
                If Not FlowerRecipeSubstitution.FlowerType.Id = -1 Then
                    If FlowerRecipeSubstitution.FlowerRecipeId = -1 Then FlowerRecipeSubstitution.FlowerRecipeId = FlowerComponent.Id
                    Dim DR As DataRow = Me.FillFlowerRecipeSubstitutionDataRow(FlowerRecipeSubstitution, dtFlowerRecipeSubstitutions)
                    dtFlowerRecipeSubstitutions.Rows.Add(DR)
                    dtFlowerRecipeSubstitutions.AcceptChanges()
                End If
            Next
            For Each FlowerRecipeCondition As FlowerRecipeCondition In FlowerComponent.FlowerRecipeConditions

                ' A condition is kept only when it sets a color or a variety and also a condition
                ' type. Or does not short-circuit, so FlowerColor and FlowerVariety must both be
                ' non-null objects.
                If Not FlowerRecipeCondition.FlowerColor.Id = -1 Or Not FlowerRecipeCondition.FlowerVariety.Id = -1 Then
                    If Not FlowerRecipeCondition.ProductComponentConditionType.Id = -1 Then
                        If FlowerRecipeCondition.FlowerRecipeId = -1 Then FlowerRecipeCondition.FlowerRecipeId = FlowerComponent.Id
                        Dim DR As DataRow = Me.FillFlowerRecipeConditionDataRow(FlowerRecipeCondition, dtFlowerRecipeConditions)
                        dtFlowerRecipeConditions.Rows.Add(DR)
                        dtFlowerRecipeConditions.AcceptChanges()
                    End If
                End If
            Next
        Next

        ' The extra rows always go as table-valued parameters, with no server version check,
        ' together with the same FlowerRecipeId sent to the first call.
        With Command
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SaveFlowerRecipesExtendProperties"
            .Parameters.AddWithValue("@FlowerRecipePropertyValues", dtFlowerRecipePropertyValues)
            .Parameters.AddWithValue("@FlowerRecipeSubstitutions", dtFlowerRecipeSubstitutions)
            .Parameters.AddWithValue("@FlowerRecipeConditions", dtFlowerRecipeConditions)
            If FlowerRecipeId.HasValue Then
                .Parameters.AddWithValue("@FlowerRecipeId", FlowerRecipeId)
            Else
                .Parameters.AddWithValue("@FlowerRecipeId", DBNull.Value)
            End If
            Adapter.SelectCommand = Command
            Adapter.Fill(NewFlowerRecipePropertyValues)
            .Parameters.Clear()
            .CommandText = ""
        End With

        ' Only the first call's result is returned.
        Return NewFlowerRecipesIds

    End Function
    ''' <summary>
    ''' Runs the same two-call save as SaveFlowerRecipes, but for hardgood components, and property
    ''' values are the only extra rows.
    ''' </summary>
    Public Function SaveHardgoodRecipes(ByVal Recipe As Recipe, ByRef Command As SqlCommand, ByRef Adapter As SqlDataAdapter) As DataTable
        Dim newhardgoodrecipesids As New DataTable
        Dim dthardgoodrecipe As New DataTable("HardgoodRecipes")
        Dim hardgoodrecipesequancenumber As Integer = 0
        Dim dtHardGoodRecipePropertyValues As New DataTable("HardgoodRecipePropertyValues")
        Dim newhardgoodrecipepropertyvaluesids As New DataTable
        Dim HardgoodRecipeId As System.Nullable(Of Integer) = Nothing
        Dim RecipeId As System.Nullable(Of Integer) = Nothing

        dthardgoodrecipe = Me.GetHardgoodRecipeDataTableStructure()
        dtHardGoodRecipePropertyValues = Me.GetHardgoodRecipePropertyValuesDataTableStructure()

        'set the hgr max sequence number
        Dim iHGRSeqNumber As Integer = 0
        ' Finds the highest existing sequence number, which stays 0 when every number is negative
        ' or the list is empty.
        For Each item As ThinHardgoodComponent In Recipe.HardgoodRecipe.HardgoodComponents
            If item.SequenceNumber > iHGRSeqNumber Then iHGRSeqNumber = item.SequenceNumber
        Next

        For Each item As ThinHardgoodComponent In Recipe.HardgoodRecipe.HardgoodComponents
            hardgoodrecipesequancenumber += 1
            ' New components are numbered after that maximum in list order. Example: 3, -1, -1
            ' become 3, 4, 5.
            If item.SequenceNumber < 0 Then
                iHGRSeqNumber += 1
                item.SequenceNumber = iHGRSeqNumber
            End If

            Dim nullableId As Integer? = IIf(item.Id < 0, _
                                   Nothing, _
                                   CType(item.Id, Integer?))
            dthardgoodrecipe.Rows.Add( _
            nullableId, _
            item.SequenceNumber, _
            item.Hardgood.HardgoodType.Name, _
            item.Hardgood.Id, _
            item.Quantity _
            )
            ' HardgoodRecipeId is the Id of the first component that already has one, not an Id of
            ' the recipe itself. It stays null when all components are new.
            If nullableId.HasValue Then
                If Not HardgoodRecipeId.HasValue Then HardgoodRecipeId = nullableId
            End If

        Next
        With Command
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SaveHardgoodRecipes"

            ' This is the same XML path as for flowers, selected by the same server version.
            If Command.Connection.ServerVersion.StartsWith("09.") Then
                For Each col As DataColumn In dthardgoodrecipe.Columns
                    col.ColumnMapping = MappingType.Attribute
                Next
                Dim ztb As New StringBuilder("")
                Dim ts As New StringWriter(ztb)

                dthardgoodrecipe.WriteXml(ts, System.Data.XmlWriteMode.WriteSchema)

                Dim m_blob As SqlClient.SqlParameter = Command.CreateParameter
                m_blob.ParameterName = "@dataset"
                m_blob.DbType = DbType.String
                m_blob.Value = ztb.ToString

                Command.Parameters.Add(m_blob)

                Dim p_hardgood_recipe_id As SqlClient.SqlParameter = Command.CreateParameter
                p_hardgood_recipe_id.ParameterName = "@HardgoodRecipeId"
                p_hardgood_recipe_id.DbType = DbType.Int32
                If HardgoodRecipeId.HasValue Then
                    p_hardgood_recipe_id.Value = HardgoodRecipeId
                Else
                    p_hardgood_recipe_id.Value = DBNull.Value
                End If
                Command.Parameters.Add(p_hardgood_recipe_id)

                If Recipe.Id > 0 Then RecipeId = Recipe.Id
                Dim p_recipe_id As SqlClient.SqlParameter = Command.CreateParameter
                p_recipe_id.ParameterName = "@RecipeId"
                p_recipe_id.DbType = DbType.Int32
                If RecipeId.HasValue Then
                    p_recipe_id.Value = RecipeId
                Else
                    p_recipe_id.Value = DBNull.Value
                End If
                Command.Parameters.Add(p_recipe_id)
            Else
                If HardgoodRecipeId.HasValue Then
                    .Parameters.AddWithValue("@HardgoodRecipeId", HardgoodRecipeId)
                Else
                    .Parameters.AddWithValue("@HardgoodRecipeId", DBNull.Value)
                End If
                .Parameters.AddWithValue("@HardgoodRecipes", dthardgoodrecipe)
            End If
            Adapter.SelectCommand = Command
            Adapter.Fill(newhardgoodrecipesids)

            .Parameters.Clear()
            .CommandText = ""
        End With

        ' Unlike the flower path, a returned row with no matching component is ignored here.
        For Each dr As DataRow In newhardgoodrecipesids.Rows
            Dim SeqNum As Integer = Convert.ToInt32(dr("SequenceNumber"))
            Dim ThiHardgoodComponent = From t In Recipe.HardgoodRecipe.HardgoodComponents
                Where t.SequenceNumber = SeqNum
                Select t

            ' oHGR is typed Object, so the Id assignment below is late bound.
            Dim oHGR As Object = TryCast(ThiHardgoodComponent.FirstOrDefault(), ThinHardgoodComponent)
            If Not oHGR Is Nothing Then
                oHGR.Id = dr("Id")
            End If
        Next

        'Now handle the recipe property values...
        For Each HardgoodComponent As ThinHardgoodComponent In Recipe.HardgoodRecipe.HardgoodComponents

            For Each HardgoodRecipePropertyValue As HardgoodRecipePropertyValue In HardgoodComponent.HardgoodRecipePropertyValues
                ' Value must not be Nothing, since Replace is called on it without a check, and
                ' only non-empty results become rows.
                HardgoodRecipePropertyValue.Value = HardgoodRecipePropertyValue.Value.Replace("&amp;", "&")
                If HardgoodRecipePropertyValue.Value <> "" Then
                    ' As with flowers, -1 is replaced by the component Id copied back from the
                    ' first call.
                    If HardgoodRecipePropertyValue.HardgoodRecipeId = -1 Then HardgoodRecipePropertyValue.HardgoodRecipeId = HardgoodComponent.Id
                    Dim DR As DataRow = Me.FillHardgoodRecipePropertyValueDataRow(HardgoodRecipePropertyValue, dtHardGoodRecipePropertyValues)
                    dtHardGoodRecipePropertyValues.Rows.Add(DR)
                    dtHardGoodRecipePropertyValues.AcceptChanges()
                End If
            Next
        Next

        'add sequence number to record
        Dim seq As Integer = 1
        ' Rows are numbered in the order they were added, counting across all components rather
        ' than within each one. Example: components with two values and then one value get 1, 2,
        ' 3.
        For Each r As DataRow In dtHardGoodRecipePropertyValues.Rows
            r.Item("SequenceNumber") = seq
            seq += 1
        Next


        ' The second call always uses a table-valued parameter, with the same HardgoodRecipeId as
        ' the first call.
        With Command
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SaveHardgoodRecipesExtendProperties"
            .Parameters.AddWithValue("@HardgoodRecipePropertyValues", dtHardGoodRecipePropertyValues)
            If HardgoodRecipeId.HasValue Then
                .Parameters.AddWithValue("@HardgoodRecipeId", HardgoodRecipeId)
            Else
                .Parameters.AddWithValue("@HardgoodRecipeId", DBNull.Value)
            End If
            Adapter.SelectCommand = Command
            Adapter.Fill(newhardgoodrecipepropertyvaluesids)

            .Parameters.Clear()
            .CommandText = ""
        End With

        Return newhardgoodrecipesids
    End Function

    Public Function SaveRecipe(ByVal RecipeId As System.Nullable(Of Integer), ByVal dtRecipe As DataTable, ByVal dtRecipePropertyValues As DataTable, ByRef Command As SqlCommand, ByRef Adapter As SqlDataAdapter) As DataTable
        Dim newrecipe As New DataTable

        With Command
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SaveRecipe"

            If Command.Connection.ServerVersion.StartsWith("09.") Then
                ' This changes the caller's dtRecipe object itself, because a DataTable is a
                ' reference type.
                For Each col As DataColumn In dtRecipe.Columns
                    col.ColumnMapping = MappingType.Attribute
                Next
                Dim ztb As New StringBuilder("")
                Dim ts As New StringWriter(ztb)

                dtRecipe.WriteXml(ts, System.Data.XmlWriteMode.WriteSchema)

                Dim m_blob As SqlClient.SqlParameter = Command.CreateParameter
                m_blob.ParameterName = "@dataset"
                m_blob.DbType = DbType.String
                m_blob.Value = ztb.ToString

                Command.Parameters.Add(m_blob)

                Dim p_recipe_id As SqlClient.SqlParameter = Command.CreateParameter
                p_recipe_id.ParameterName = "@RecipeId"
                p_recipe_id.DbType = DbType.Int32
                If RecipeId.HasValue Then
                    p_recipe_id.Value = RecipeId
                Else
                    p_recipe_id.Value = DBNull.Value
                End If
                Command.Parameters.Add(p_recipe_id)
            Else
                If RecipeId.HasValue Then
                    .Parameters.AddWithValue("@RecipeId", RecipeId)
                Else
                    .Parameters.AddWithValue("@RecipeId", DBNull.Value)
                End If
                .Parameters.AddWithValue("@Recipe", dtRecipe)
                .Parameters.AddWithValue("@RecipePropertyValues", dtRecipePropertyValues)
            End If
            Adapter.SelectCommand = Command
            Adapter.Fill(newrecipe)

            .Parameters.Clear()
            .CommandText = ""
        End With

        Return newrecipe
    End Function


    Public Function SaveCombo(ByVal ComboId As System.Nullable(Of Integer), ByVal dtCombo As DataTable, ByVal dtComboRecipes As DataTable, ByVal dtComboRecipeBoxSizes As DataTable, ByVal dtComboPropertyValues As DataTable, ByRef Command As SqlCommand, ByRef Adapter As SqlDataAdapter, ByVal BulkWithSpecification As Boolean) As DataTable
        Dim newcombo As New DataTable


        With Command
            ' Unlike the other methods, this one clears first, so leftovers from an earlier use of
            ' the shared command are dropped before the call.
            .Parameters.Clear()
            .CommandText = ""
            .CommandType = CommandType.StoredProcedure
            ' The 120-second timeout stays on the shared command after this method returns, since
            ' nothing here resets it.
            .CommandTimeout = 120
            .CommandText = "SaveCombo"

            If Command.Connection.ServerVersion.StartsWith("09.") Then
                For Each col As DataColumn In dtCombo.Columns
                    col.ColumnMapping = MappingType.Attribute
                Next
                Dim ztb As New StringBuilder("")
                Dim ts As New StringWriter(ztb)

                dtCombo.WriteXml(ts, System.Data.XmlWriteMode.WriteSchema)

                Dim m_blob As SqlClient.SqlParameter = Command.CreateParameter
                m_blob.ParameterName = "@datasetcombo"
                m_blob.DbType = DbType.String
                m_blob.Value = ztb.ToString

                Command.Parameters.Add(m_blob)

                ' Each XML table gets its own StringBuilder and its own parameter name, so the two
                ' strings are not merged.
                For Each col As DataColumn In dtComboRecipes.Columns
                    col.ColumnMapping = MappingType.Attribute
                Next
                Dim ztbcomborecipes As New StringBuilder("")
                Dim tscomborecipes As New StringWriter(ztbcomborecipes)

                dtComboRecipes.WriteXml(tscomborecipes, System.Data.XmlWriteMode.WriteSchema)

                Dim m_blob_comborecipes As SqlClient.SqlParameter = Command.CreateParameter
                m_blob_comborecipes.ParameterName = "@datasetcomborecipes"
                m_blob_comborecipes.DbType = DbType.String
                m_blob_comborecipes.Value = ztbcomborecipes.ToString

                Command.Parameters.Add(m_blob_comborecipes)

                Dim p_combo_id As SqlClient.SqlParameter = Command.CreateParameter
                p_combo_id.ParameterName = "@ComboId"
                p_combo_id.DbType = DbType.Int32
                If ComboId.HasValue Then
                    p_combo_id.Value = ComboId
                Else
                    p_combo_id.Value = DBNull.Value
                End If
                Command.Parameters.Add(p_combo_id)
            Else
                If ComboId.HasValue Then
                    .Parameters.AddWithValue("@ComboId", ComboId)
                Else
                    .Parameters.AddWithValue("@ComboId", DBNull.Value)
                End If
                .Parameters.AddWithValue("@Combo", dtCombo)
                .Parameters.AddWithValue("@ComboRecipes", dtComboRecipes)
                .Parameters.AddWithValue("@ComboRecipeBoxSizes", dtComboRecipeBoxSizes)
                .Parameters.AddWithValue("@ComboPropertyValues", dtComboPropertyValues)
                .Parameters.AddWithValue("@BulkWithSpecification", BulkWithSpecification)
            End If
            Adapter.SelectCommand = Command
            Adapter.Fill(newcombo)

            .Parameters.Clear()
            .CommandText = ""
        End With

        Return newcombo
    End Function

    ''' <summary>
    ''' This returns the stem total for one flower recipe. With no matching rows SUM gives NULL, and
    ''' 0 is returned.
    ''' </summary>
    Protected Function GetFlowerRecipesTotalStems(ByVal FlowerRecipeId As Integer, ByRef Command As SqlCommand) As Object
        ' Stems is an Integer but leaves through an Object result, so callers receive a boxed
        ' Integer.
        Dim Stems As Integer

        Dim sCmd As String
        sCmd = "SELECT Stems = SUM(Stems) FROM tblFlowerRecipes WHERE FlowerRecipeId = @FlowerRecipeId"

        With Command
            .CommandText = sCmd
            .Parameters.AddWithValue("@FlowerRecipeId", FlowerRecipeId)
            ' ExecuteScalar needs an open connection and returns the first column of the first
            ' row. Both Nothing and DBNull give 0 below.
            Dim oStems As Object = .ExecuteScalar()
            If oStems Is Nothing OrElse IsDBNull(oStems) Then Stems = 0 Else Stems = CType(oStems, Integer)
            ' Cleared so the shared command is left empty for its next user.
            .Parameters.Clear()
            .CommandText = ""
        End With

        Return Stems

    End Function

#End Region



End Class

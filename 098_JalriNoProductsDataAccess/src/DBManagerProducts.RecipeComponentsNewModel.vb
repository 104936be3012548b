' Builds hardgood and flower recipe component entities, plus combo recipe box sizes, from SQL
' Server rows. The Load methods map the current reader row onto an entity and then fill related
' parts with further lookups, such as property values, properties, vendor codes, subtypes,
' conditions and substitutions. Every Get method here opens its own SqlConnection, so a loader
' called inside another method's open reader loop queries on a separate connection. Property-value
' lists follow the order of the caller's property list. Each entry gets a 1-based SequenceNumber,
' and a blank placeholder stands in where no stored value exists.
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Flowers.DataAccess

Partial Public Class DBManagerProducts
    Inherits DBManagerCommon


    ''' <summary>
    ''' Maps one hardgood recipe row into a ThinHardgoodComponent, then runs extra lookups keyed by
    ''' the hardgood Id and type. HardgoodRecipeProperties decides which property values are
    ''' attached and in what order.
    ''' </summary>
    Public Function LoadThinHardgoodComponentNewModel(ByVal DataReader As IDataReader, ByVal HardgoodRecipeProperties As List(Of HardgoodRecipeProperty)) As ThinHardgoodComponent
        Dim oThinHardgoodComponent As New ThinHardgoodComponent
        Dim oDBManagerHardgoods As New DBManagerHardgoods(ConnString)

        Try
            ' Any exception from reading or converting this column, for example when the result
            ' set has no HardgoodRecipeId column, leaves the component Id at -1 instead of failing
            ' the whole load.
            oThinHardgoodComponent.Id = FormatLoadEntitieInteger(DataReader("HardgoodRecipeId"))
        Catch ex As Exception
            oThinHardgoodComponent.Id = -1
        End Try

        oThinHardgoodComponent.Hardgood.Id = FormatLoadEntitieInteger(DataReader("HardgoodId"))
        ' The type name must be set before the lookups below, because GetHardgoodVendorCode picks
        ' its table and key column from it.
        oThinHardgoodComponent.Hardgood.HardgoodType.Name = FormatLoadEntitieString(DataReader("Type"))
        oThinHardgoodComponent.Hardgood.HardgoodType.Code = FormatLoadEntitieString(DataReader("TypeCode"))
        ' Quantity is cast directly rather than through a FormatLoadEntitie helper, so a DBNull
        ' value throws InvalidCastException here.
        oThinHardgoodComponent.Quantity = CType(DataReader("Quantity"), Decimal)

        oThinHardgoodComponent.Hardgood.IntegrationCode = GetHardgoodIntegrationCode(oThinHardgoodComponent.Hardgood.Id, oThinHardgoodComponent.Hardgood.HardgoodType)
        oThinHardgoodComponent.Hardgood.VendorCode = GetHardgoodVendorCode(oThinHardgoodComponent.Hardgood.Id, oThinHardgoodComponent.Hardgood.HardgoodType)
        oThinHardgoodComponent.Hardgood.Name = GetHardgoodName(oThinHardgoodComponent.Hardgood.Id, oThinHardgoodComponent.Hardgood.HardgoodType)

        ' Cost comes from the DBManagerHardgoods instance created above with the same connection
        ' string, keyed by type name and hardgood Id.
        oThinHardgoodComponent.Hardgood.Cost = oDBManagerHardgoods.GetHardgoodSuggestedCost(oThinHardgoodComponent.Hardgood.HardgoodType.Name, oThinHardgoodComponent.Hardgood.Id)

        ' The row's Id column, not the HardgoodRecipeId column read above, keys the property
        ' values, and the Object is implicitly converted to Integer.
        oThinHardgoodComponent.HardgoodRecipePropertyValues = GetHardgoodRecipePropertyValues(DataReader("Id"), HardgoodRecipeProperties)

        ' SequenceNumber is optional in the result set. The schema table is searched for that
        ' column name, and when it is absent the component keeps its default SequenceNumber rather
        ' than throwing on a missing column.
        If DataReader.GetSchemaTable().Select("ColumnName='SequenceNumber'").Length > 0 Then
            oThinHardgoodComponent.SequenceNumber = DBManagerCommon.Cast(DataReader("SequenceNumber"), System.TypeCode.Int32)
        End If

        ' Only type "Other" has a stored subtype, looked up by hardgood Id. If that lookup reports
        ' Id -1, the subtype is named "Other" so it still has a display name.
        If oThinHardgoodComponent.Hardgood.HardgoodType.Name = "Other" Then
            Dim oHardgoodSubType As New HardgoodSubType
            oHardgoodSubType = oDBManagerHardgoods.GetHardgoodSubType(oThinHardgoodComponent.Hardgood.Id)
            If oHardgoodSubType.Id = -1 Then
                oHardgoodSubType.Name = oThinHardgoodComponent.Hardgood.HardgoodType.Name
            End If
            oThinHardgoodComponent.Hardgood.HardgoodType.HardgoodSubType = oHardgoodSubType
        Else
            ' For every other type a synthetic subtype is built with Id -1 and a Name that copies
            ' the type name, so callers always find a non-null subtype.
            Dim oHardgoodSubType As New HardgoodSubType
            oHardgoodSubType.Id = -1
            oHardgoodSubType.Name = oThinHardgoodComponent.Hardgood.HardgoodType.Name
            oThinHardgoodComponent.Hardgood.HardgoodType.HardgoodSubType = oHardgoodSubType
        End If

        Return oThinHardgoodComponent
    End Function

    Public Function GetHardgoodVendorCode(ByVal Id As Integer, ByVal HardgoodType As HardgoodType) As String

        Dim oConn As New SqlConnection(ConnString)
        Dim oCmd As New SqlCommand
        Dim SQL As String = ""

        ' IIf evaluates both branches and returns Object, which is converted to String on
        ' assignment.
        Dim tableName As String = IIf(HardgoodType.Name <> "Other", "tbl" & HardgoodType.Name & "s", "tblHardgoods")
        Dim fieldId As String = IIf(HardgoodType.Name <> "Other", HardgoodType.Name & "Id", "HardgoodId")

        oConn.Open()
        oCmd.Connection = oConn
        ' SQL cannot take table or column names as parameters, so they are spliced in as
        ' bracket-quoted identifiers with any "]" doubled to keep each one a single identifier,
        ' while the Id value travels as @Id. RTRIM(ISNULL(...,'')) turns a NULL code into "" and
        ' strips trailing spaces.
        SQL = "SELECT RTRIM(ISNULL(VendorCode,'')) FROM [" & tableName.Replace("]", "]]") & "] WHERE [" & fieldId.Replace("]", "]]") & "]=@Id"
        oCmd.CommandText = SQL
        oCmd.Parameters.AddWithValue("@Id", Id)
        Dim VendorCode As Object
        Try
            VendorCode = oCmd.ExecuteScalar
            ' ExecuteScalar returns Nothing when no row matches, so it is replaced by "" to keep
            ' the ToString call below from failing.
            If VendorCode Is Nothing Then
                VendorCode = ""
            End If
        Catch ex As Exception
            Throw ex
        Finally
            oConn.Close()
            oCmd.Dispose()
        End Try
        Return VendorCode.ToString()
    End Function

    ''' <summary>
    ''' Issues one query per requested property over a single connection and command, and returns
    ''' exactly one entry per property in the input order. For example, with three properties where
    ''' only the second has a stored row, the result is placeholder (seq 1), loaded value (seq 2),
    ''' placeholder (seq 3). An empty property list yields an empty list.
    ''' </summary>
    Public Function GetHardgoodRecipePropertyValues(ByVal HardgoodRecipeId As Integer, ByVal HardgoodRecipeProperties As List(Of HardgoodRecipeProperty)) As List(Of HardgoodRecipePropertyValue)
        Dim HardgoodRecipePropertyValues As New List(Of HardgoodRecipePropertyValue)
        ' A 1-based position counter, held as Object and converted implicitly when assigned to
        ' SequenceNumber.
        Dim cantIteration As Object = 1
        Dim oConn As New SqlConnection(ConnString)
        Dim oCmd As New SqlCommand
        Dim oDataReader As IDataReader = Nothing
        Dim SQL As String = ""

        oConn.Open()
        oCmd.Connection = oConn
        Try
            For Each HardgoodRecipeProperty In HardgoodRecipeProperties
                SQL = " SELECT  * FROM tblHardgoodRecipePropertyValues WHERE HardgoodRecipeId = @HardgoodRecipeId AND HardgoodRecipePropertyId = @HardgoodRecipePropertyId"
                oCmd.CommandText = SQL
                ' The command is reused on every pass, so the old parameters are cleared first.
                ' Otherwise each pass would add a second set of same-named parameters.
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("@HardgoodRecipeId", HardgoodRecipeId)
                oCmd.Parameters.AddWithValue("@HardgoodRecipePropertyId", HardgoodRecipeProperty.Id)

                oDataReader = oCmd.ExecuteReader

                Dim oHardgoodRecipePropertyValue As HardgoodRecipePropertyValue
                ' Only the first matching row is used, even if several stored values exist for one
                ' property.
                If oDataReader.Read() Then
                    ' LoadHardgoodRecipePropertyValue calls GetHardgoodRecipeProperty, which opens
                    ' its own connection. That is why it can run while this reader is still open.
                    oHardgoodRecipePropertyValue = LoadHardgoodRecipePropertyValue(oDataReader)
                    ' The stored SequenceNumber read by the loader is overwritten with the
                    ' position in the caller's property list.
                    oHardgoodRecipePropertyValue.SequenceNumber = cantIteration
                    HardgoodRecipePropertyValues.Add(oHardgoodRecipePropertyValue)
                Else
                    ' A placeholder for a property with no stored value. Id -1 and
                    ' HardgoodRecipeId -1 mark it as unsaved, and it carries the requested
                    ' property and an empty Value so callers can still show and fill it.
                    oHardgoodRecipePropertyValue = New HardgoodRecipePropertyValue
                    oHardgoodRecipePropertyValue.Id = -1
                    oHardgoodRecipePropertyValue.SequenceNumber = cantIteration
                    oHardgoodRecipePropertyValue.HardgoodRecipeId = -1
                    oHardgoodRecipePropertyValue.HardgoodRecipeProperty = HardgoodRecipeProperty
                    oHardgoodRecipePropertyValue.Value = ""
                    HardgoodRecipePropertyValues.Add(oHardgoodRecipePropertyValue)
                End If
                cantIteration += 1
                ' The reader must be closed before the next pass calls ExecuteReader on the same
                ' connection, because a connection without multiple active result sets allows only
                ' one open reader.
                If oDataReader IsNot Nothing Then
                    If Not oDataReader.IsClosed Then
                        oDataReader.Close()
                    End If
                End If
            Next
        Catch ex As Exception
            Throw ex
        Finally
            ' Closes the reader again here in case an exception left it open partway through the
            ' loop.
            If oDataReader IsNot Nothing Then
                If Not oDataReader.IsClosed Then
                    oDataReader.Close()
                End If
            End If
            oConn.Close()
            oConn.Dispose()
            oCmd.Dispose()

        End Try
        Return HardgoodRecipePropertyValues

    End Function

    ''' <summary>
    ''' Maps one tblHardgoodRecipePropertyValues row. The property definition is resolved by a
    ''' separate query per value through GetHardgoodRecipeProperty.
    ''' </summary>
    Public Function LoadHardgoodRecipePropertyValue(ByVal DataReader As IDataReader) As HardgoodRecipePropertyValue
        Dim oHardgoodRecipePropertyValue As New HardgoodRecipePropertyValue

        oHardgoodRecipePropertyValue.Id = FormatLoadEntitieInteger(DataReader("HardgoodRecipePropertyValueId"))
        oHardgoodRecipePropertyValue.SequenceNumber = FormatLoadEntitieInteger(DataReader("SequenceNumber"))
        oHardgoodRecipePropertyValue.HardgoodRecipeId = FormatLoadEntitieInteger(DataReader("HardgoodRecipeId"))
        oHardgoodRecipePropertyValue.HardgoodRecipeProperty = GetHardgoodRecipeProperty(FormatLoadEntitieInteger(DataReader("HardgoodRecipePropertyId")))
        oHardgoodRecipePropertyValue.Value = FormatLoadEntitieString(DataReader("Value"))

        Return oHardgoodRecipePropertyValue
    End Function

    ''' <summary>
    ''' Returns the property with the given Id. If no row matches, the result is the freshly
    ''' constructed default HardgoodRecipeProperty. If several rows matched, the last one read would
    ''' win.
    ''' </summary>
    Public Function GetHardgoodRecipeProperty(ByVal HardgoodRecipePropertyId As Integer) As HardgoodRecipeProperty
        Dim oConn As New SqlConnection(ConnString)
        Dim oCmd As New SqlCommand
        Dim oDataReader As IDataReader = Nothing
        Dim SQL As String = ""
        Dim oHardgoodRecipeProperty As New HardgoodRecipeProperty
        SQL = " SELECT  * FROM tblHardgoodRecipeProperties WHERE HardgoodRecipePropertyId = @HardgoodRecipePropertyId ORDER BY HardgoodRecipePropertyId ASC"

        oConn.Open()
        oCmd.Connection = oConn
        oCmd.CommandText = SQL
        oCmd.Parameters.AddWithValue("@HardgoodRecipePropertyId", HardgoodRecipePropertyId)

        Try
            oDataReader = oCmd.ExecuteReader
            While oDataReader.Read()
                oHardgoodRecipeProperty = LoadHardgoodRecipeProperty(oDataReader)
            End While


        Catch ex As Exception
            Throw ex
        Finally
            If oDataReader IsNot Nothing Then
                If Not oDataReader.IsClosed Then
                    oDataReader.Close()
                End If
            End If
            oConn.Close()
            oConn.Dispose()
            oCmd.Dispose()
        End Try
        Return oHardgoodRecipeProperty
    End Function


    ''' <summary>
    ''' Maps one tblHardgoodRecipeProperties row. MaxLength and ClientValidatorFunction go through
    ''' DBManagerCommon.Cast with explicit target type codes instead of the FormatLoadEntitie
    ''' helpers.
    ''' </summary>
    Public Function LoadHardgoodRecipeProperty(ByVal DataReader As IDataReader) As HardgoodRecipeProperty
        Dim oHardgoodRecipeProperty As New HardgoodRecipeProperty

        oHardgoodRecipeProperty.Id = FormatLoadEntitieInteger(DataReader("HardgoodRecipePropertyId"))
        oHardgoodRecipeProperty.Name = FormatLoadEntitieString(DataReader("Name"))
        oHardgoodRecipeProperty.DataType = FormatLoadEntitieString(DataReader("DataType"))
        oHardgoodRecipeProperty.HardgoodType = FormatLoadEntitieString(DataReader("HardgoodType"))
        oHardgoodRecipeProperty.HardgoodSubType = FormatLoadEntitieString(DataReader("HardgoodSubType"))
        oHardgoodRecipeProperty.MaxLength = DBManagerCommon.Cast(DataReader("MaxLength"), System.TypeCode.Int32)
        oHardgoodRecipeProperty.ClientValidatorFunction = DBManagerCommon.Cast(DataReader("ClientValidatorFunction"), System.TypeCode.String)

        Return oHardgoodRecipeProperty
    End Function

    ''' <summary>
    ''' Returns the flower components of one flower recipe, ordered by SequenceNumber, or an empty
    ''' list when none exist. Each row is built by LoadThinFlowerComponentNewModel, which runs
    ''' several further queries on their own connections while this reader stays open.
    ''' </summary>
    Public Function GetFlowerRecipeNewModel(ByVal FlowerRecipeId As Integer, ByVal FlowerRecipeProperties As List(Of FlowerRecipeProperty)) As List(Of ThinFlowerComponent)
        Dim lst As New List(Of ThinFlowerComponent)
        Dim oThinFlowerComponent As ThinFlowerComponent
        Dim oConn As New SqlConnection(ConnString)
        Dim oCmd As New SqlCommand
        Dim oDataReader As IDataReader = Nothing
        Dim SQL As String = ""

        SQL = " SELECT  * FROM tblFlowerRecipes"
        SQL = SQL & " WHERE FlowerRecipeId = @FlowerRecipeId ORDER BY SequenceNumber ASC"
        oConn.Open()
        oCmd.Connection = oConn
        oCmd.CommandText = SQL
        oCmd.Parameters.AddWithValue("@FlowerRecipeId", FlowerRecipeId)
        Try
            oDataReader = oCmd.ExecuteReader
            While oDataReader.Read()
                oThinFlowerComponent = LoadThinFlowerComponentNewModel(oDataReader, FlowerRecipeProperties)
                lst.Add(oThinFlowerComponent)
            End While

        Catch ex As Exception
            Throw ex
        Finally
            If oDataReader IsNot Nothing Then
                If Not oDataReader.IsClosed Then
                    oDataReader.Close()
                End If
            End If
            oConn.Close()
            oConn.Dispose()
            oCmd.Dispose()

        End Try
        Return lst
    End Function

    ''' <summary>
    ''' Maps one tblFlowerRecipes row into a ThinFlowerComponent. It resolves the flower from its
    ''' type, variety, grade and color Ids, and attaches property values, conditions and
    ''' substitutions keyed by the row's Id column.
    ''' </summary>
    Public Function LoadThinFlowerComponentNewModel(ByVal DataReader As IDataReader, ByVal FlowerRecipeProperties As List(Of FlowerRecipeProperty)) As ThinFlowerComponent
        Dim oThinFlowerComponent As New ThinFlowerComponent
        Dim oDBManagerFlowers As New DBManagerFlowers(ConnString)
        ' The four Ids are read up front because both the flower lookup and the suggested grams
        ' lookup below need them.
        Dim typeId As Integer = FormatLoadEntitieInteger(DataReader("TypeId"))
        Dim colorId As Integer = FormatLoadEntitieInteger(DataReader("ColorId"))
        Dim gradeId As Integer = FormatLoadEntitieInteger(DataReader("GradeId"))
        Dim varietyId As Integer = FormatLoadEntitieInteger(DataReader("VarietyId"))
        ' Any exception from reading or converting Id leaves the component Id at -1.
        Try
            oThinFlowerComponent.Id = FormatLoadEntitieInteger(DataReader("Id"))
        Catch ex As Exception
            oThinFlowerComponent.Id = -1
        End Try

        oThinFlowerComponent.Flower.Id = FormatLoadEntitieInteger(DataReader("FlowerRecipeId"))

        ' The flower is chosen by the combination of type, variety, grade and color, not by a
        ' single flower key.
        oThinFlowerComponent.Flower = oDBManagerFlowers.GetThinFlowerForNewProductModel(typeId, varietyId, gradeId, colorId)

        ' The Stems column supplies Quantity.
        oThinFlowerComponent.Quantity = FormatLoadEntitieInteger(DataReader("Stems"))

        ' The GramsPerBunch column feeds GramsPerStem only when it is not DBNull. Otherwise
        ' GramsPerStem keeps its default.
        If Not DataReader("GramsPerBunch") Is DBNull.Value Then
            oThinFlowerComponent.GramsPerStem = FormatLoadEntitieDouble(DataReader("GramsPerBunch"))
        End If

        ' The suggested value depends only on type and variety, not on grade or color.
        oThinFlowerComponent.SuggestedGramsPerStem = GetGramsPerStemsByFlowerType(typeId, varietyId)

        ' The same row Id, implicitly converted to Integer, keys the property values, conditions
        ' and substitutions.
        oThinFlowerComponent.FlowerRecipePropertyValues = GetFlowerRecipePropertyValues(DataReader("Id"), FlowerRecipeProperties)

        oThinFlowerComponent.FlowerRecipeConditions = GetFlowerRecipeConditions(DataReader("Id"))
        oThinFlowerComponent.FlowerRecipeSubstitutions = GetFlowerRecipeSubstitutions(DataReader("Id"))

        ' Same optional-column check as the hardgood loader: SequenceNumber is read only when the
        ' result set contains it.
        If DataReader.GetSchemaTable().Select("ColumnName='SequenceNumber'").Length > 0 Then
            oThinFlowerComponent.SequenceNumber = DBManagerCommon.Cast(DataReader("SequenceNumber"), System.TypeCode.Int32)
        End If

        Return oThinFlowerComponent
    End Function

    ''' <summary>
    ''' Mirrors GetHardgoodRecipePropertyValues for flowers: one query per requested property, one
    ''' entry per property in input order, and a 1-based SequenceNumber. The FlowerRecipeId argument
    ''' receives the component row's Id from LoadThinFlowerComponentNewModel.
    ''' </summary>
    Public Function GetFlowerRecipePropertyValues(ByVal FlowerRecipeId As Integer, ByVal FlowerRecipeProperties As List(Of FlowerRecipeProperty)) As List(Of FlowerRecipePropertyValue)
        Dim FlowerRecipePropertyValues As New List(Of FlowerRecipePropertyValue)
        Dim cantIteration As Object = 1
        Dim oConn As New SqlConnection(ConnString)
        Dim oCmd As New SqlCommand
        Dim oDataReader As IDataReader = Nothing
        Dim SQL As String = ""

        oConn.Open()
        oCmd.Connection = oConn
        Try
            For Each FlowerRecipeProperty In FlowerRecipeProperties
                SQL = " SELECT  * FROM tblFlowerRecipePropertyValues WHERE FlowerRecipeId = @FlowerRecipeId AND FlowerRecipePropertyId = @FlowerRecipePropertyId"
                oCmd.CommandText = SQL
                ' Parameters are cleared because the command is reused for every property.
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("@FlowerRecipeId", FlowerRecipeId)
                oCmd.Parameters.AddWithValue("@FlowerRecipePropertyId", FlowerRecipeProperty.Id)

                oDataReader = oCmd.ExecuteReader

                Dim oFlowerRecipePropertyValue As FlowerRecipePropertyValue
                If oDataReader.Read() Then
                    ' The loader opens its own connection for the property definition, so it can
                    ' run while this reader is open. The stored SequenceNumber is then overwritten
                    ' with the list position.
                    oFlowerRecipePropertyValue = LoadFlowerRecipePropertyValue(oDataReader)
                    oFlowerRecipePropertyValue.SequenceNumber = cantIteration
                    FlowerRecipePropertyValues.Add(oFlowerRecipePropertyValue)
                Else
                    ' A placeholder for a property with no stored value: Ids of -1, the requested
                    ' property attached, and an empty Value.
                    oFlowerRecipePropertyValue = New FlowerRecipePropertyValue
                    oFlowerRecipePropertyValue.Id = -1
                    oFlowerRecipePropertyValue.SequenceNumber = cantIteration
                    oFlowerRecipePropertyValue.FlowerRecipeId = -1
                    oFlowerRecipePropertyValue.FlowerRecipeProperty = FlowerRecipeProperty
                    oFlowerRecipePropertyValue.Value = ""
                    FlowerRecipePropertyValues.Add(oFlowerRecipePropertyValue)
                End If
                cantIteration += 1
                ' Closing the reader before the next ExecuteReader keeps only one reader open on
                ' the shared connection at a time.
                If oDataReader IsNot Nothing Then
                    If Not oDataReader.IsClosed Then
                        oDataReader.Close()
                    End If
                End If
            Next
        Catch ex As Exception
            Throw ex
        Finally
            If oDataReader IsNot Nothing Then
                If Not oDataReader.IsClosed Then
                    oDataReader.Close()
                End If
            End If
            oConn.Close()
            oConn.Dispose()
            oCmd.Dispose()

        End Try
        Return FlowerRecipePropertyValues

    End Function

    ''' <summary>
    ''' Maps one tblFlowerRecipePropertyValues row. Its property definition comes from a separate
    ''' query.
    ''' </summary>
    Public Function LoadFlowerRecipePropertyValue(ByVal DataReader As IDataReader) As FlowerRecipePropertyValue
        Dim oFlowerRecipePropertyValue As New FlowerRecipePropertyValue

        oFlowerRecipePropertyValue.Id = FormatLoadEntitieInteger(DataReader("FlowerRecipePropertyValueId"))
        oFlowerRecipePropertyValue.SequenceNumber = FormatLoadEntitieInteger(DataReader("SequenceNumber"))
        oFlowerRecipePropertyValue.FlowerRecipeId = FormatLoadEntitieInteger(DataReader("FlowerRecipeId"))
        oFlowerRecipePropertyValue.FlowerRecipeProperty = GetFlowerRecipeProperty(FormatLoadEntitieInteger(DataReader("FlowerRecipePropertyId")))
        oFlowerRecipePropertyValue.Value = FormatLoadEntitieString(DataReader("Value"))

        Return oFlowerRecipePropertyValue
    End Function

    ''' <summary>
    ''' Returns the matching flower recipe property, or a default FlowerRecipeProperty when no row
    ''' matches.
    ''' </summary>
    Public Function GetFlowerRecipeProperty(ByVal FlowerRecipePropertyId As Integer) As FlowerRecipeProperty
        Dim oConn As New SqlConnection(ConnString)
        Dim oCmd As New SqlCommand
        Dim oDataReader As IDataReader = Nothing
        Dim SQL As String = ""
        Dim oFlowerRecipeProperty As New FlowerRecipeProperty
        SQL = " SELECT  * FROM tblFlowerRecipeProperties WHERE FlowerRecipePropertyId = @FlowerRecipePropertyId"

        oConn.Open()
        oCmd.Connection = oConn
        oCmd.CommandText = SQL
        oCmd.Parameters.AddWithValue("@FlowerRecipePropertyId", FlowerRecipePropertyId)

        Try
            oDataReader = oCmd.ExecuteReader
            While oDataReader.Read()
                oFlowerRecipeProperty = LoadFlowerRecipeProperty(oDataReader)
            End While


        Catch ex As Exception
            Throw ex
        Finally
            If oDataReader IsNot Nothing Then
                If Not oDataReader.IsClosed Then
                    oDataReader.Close()
                End If
            End If
            oConn.Close()
            oConn.Dispose()
            oCmd.Dispose()
        End Try
        Return oFlowerRecipeProperty
    End Function


    ''' <summary>
    ''' Maps only Id, Name, DataType and MaxLength. Unlike the hardgood property, there are no type,
    ''' subtype or validator fields.
    ''' </summary>
    Public Function LoadFlowerRecipeProperty(ByVal DataReader As IDataReader) As FlowerRecipeProperty
        Dim oFlowerRecipeProperty As New FlowerRecipeProperty

        oFlowerRecipeProperty.Id = FormatLoadEntitieInteger(DataReader("FlowerRecipePropertyId"))
        oFlowerRecipeProperty.Name = FormatLoadEntitieString(DataReader("Name"))
        oFlowerRecipeProperty.DataType = FormatLoadEntitieString(DataReader("DataType"))
        oFlowerRecipeProperty.MaxLength = DBManagerCommon.Cast(DataReader("MaxLength"), System.TypeCode.Int32)

        Return oFlowerRecipeProperty
    End Function

    ''' <summary>
    ''' Returns every box-size row of one combo recipe, each mapped by LoadComboRecipeBoxSize. The
    ''' query has no ORDER BY, so the list order is whatever the server returns, and an empty list
    ''' means none exist.
    ''' </summary>
    Public Function GetComboRecipeBoxSizes(ByVal ComboRecipeId As Integer) As List(Of ComboRecipeBoxSize)
        Dim oConn As New SqlConnection(ConnString)
        Dim oCmd As New SqlCommand
        Dim oDataReader As IDataReader = Nothing
        Dim SQL As String = ""
        Dim lstComboRecipeBoxSizes As New List(Of ComboRecipeBoxSize)
        Dim oComboRecipeBoxSize As ComboRecipeBoxSize
        SQL = " SELECT  * FROM tblComboRecipeBoxSizes WHERE ComboRecipeId = @ComboRecipeId"
        oConn.Open()
        oCmd.Connection = oConn
        oCmd.CommandText = SQL
        oCmd.Parameters.AddWithValue("@ComboRecipeId", ComboRecipeId)

        Try
            oDataReader = oCmd.ExecuteReader
            While oDataReader.Read()
                oComboRecipeBoxSize = LoadComboRecipeBoxSize(oDataReader)
                lstComboRecipeBoxSizes.Add(oComboRecipeBoxSize)
            End While


        Catch ex As Exception
            Throw ex
        Finally
            If oDataReader IsNot Nothing Then
                If Not oDataReader.IsClosed Then
                    oDataReader.Close()
                End If
            End If
            oConn.Close()
            oConn.Dispose()
            oCmd.Dispose()
        End Try
        Return lstComboRecipeBoxSizes
    End Function
End Class

' Stores flower varieties, links flower types to colors, finds records imported from another
' company's catalog, and matches flower recipes through stored procedures. Each method opens its
' own SqlConnection from ConnString, runs one query or a loop of statements, and closes the
' reader, command and connection in Finally. LoadFlowerColor, LoadThinFlower and the other Load
' helpers turn the current reader row into an entity. The write methods turn any exception into a
' False result, while the read methods rethrow after cleanup. The two recipe finders can instead
' run on a command the caller supplies, and then leave its connection open for the caller.
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Enums
Partial Public Class DBManagerFlowers
  Inherits DBManagerCommon

#Region "FlowerTypesAndColors"

  ''' <summary>
  ''' Builds one UPDATE for the tblFlowers row whose FlowerId is FlowerVariety.Id. TypeId comes from
  ''' the FlowerTypeId argument, not from the variety. Returns True whenever the statement runs
  ''' without an exception, even if no row matched, and False on any exception.
  ''' </summary>
  Public Function UpdateFlowerVariety(ByVal FlowerTypeId As Integer, ByVal FlowerVariety As FlowerVariety) As Boolean

    Dim sqlConnection1 As New SqlConnection(ConnString)
    Dim cmd As New SqlCommand
    Dim strQuery As String

    strQuery = "UPDATE tblFlowers SET"

    strQuery &= " TypeId = " & FlowerTypeId.ToString
    ' Single quotes become backticks before the text is put inside the quoted literal, so a name
    ' like O'Hara is stored as O`Hara.
    strQuery &= ", Variety = '" & FlowerVariety.Name.Replace("'", "`") & "'"
    strQuery &= ", PrimaryColorId = " & FlowerVariety.PrimaryColor.ToString
    ' Only exactly -1 means "no secondary color" and is stored as NULL. Any other value, including
    ' other negatives, is written as given.
    If FlowerVariety.SecondaryColor <> -1 Then
      strQuery &= ", SecondaryColorId = " & FlowerVariety.SecondaryColor.ToString
    Else
      strQuery &= ", SecondaryColorId = NULL"
    End If
    ' In VB a Nothing string compares equal to "", so both a missing and an empty Breeder are
    ' stored as NULL. The same holds for Description and SellingPoints below.
    If FlowerVariety.Breeder <> "" Then
      strQuery &= ", Breeder = '" & FlowerVariety.Breeder.Replace("'", "`") & "'"
    Else
      strQuery &= ", Breeder = NULL"
    End If
    If FlowerVariety.Description <> "" Then
      strQuery &= ", Description = '" & FlowerVariety.Description.Replace("'", "`") & "'"
    Else
      strQuery &= ", Description = NULL"
    End If
    If FlowerVariety.SellingPoints <> "" Then
      strQuery &= ", SellingPoints = '" & FlowerVariety.SellingPoints.Replace("'", "`") & "'"
    Else
      strQuery &= ", SellingPoints = NULL"
    End If

    ' Substitutes
    If FlowerVariety.SubstituteId1 >= 0 Then
      ' For each of the four substitutes, any id of 0 or more is stored and any negative id
      ' becomes NULL. This differs from the exact -1 test used for SecondaryColor.
      strQuery &= ", SubstituteId1 = " & FlowerVariety.SubstituteId1.ToString
    Else
      strQuery &= ", SubstituteId1 = NULL"
    End If
    If FlowerVariety.SubstituteId2 >= 0 Then
      strQuery &= ", SubstituteId2 = " & FlowerVariety.SubstituteId2.ToString
    Else
      strQuery &= ", SubstituteId2 = NULL"
    End If
    If FlowerVariety.SubstituteId3 >= 0 Then
      strQuery &= ", SubstituteId3 = " & FlowerVariety.SubstituteId3.ToString
    Else
      strQuery &= ", SubstituteId3 = NULL"
    End If
    If FlowerVariety.SubstituteId4 >= 0 Then
      strQuery &= ", SubstituteId4 = " & FlowerVariety.SubstituteId4.ToString
    Else
      strQuery &= ", SubstituteId4 = NULL"
    End If


    ' The row is chosen only by the variety's own Id. FlowerTypeId is used just as the new TypeId
    ' value.
    strQuery &= " WHERE FlowerId = " & FlowerVariety.Id.ToString
    Try
      sqlConnection1.Open()
      cmd = New SqlCommand(strQuery, sqlConnection1)
      cmd.ExecuteNonQuery()
      ' The result is returned by assigning to the function name, so the Finally block still runs
      ' before the caller sees it.
      UpdateFlowerVariety = True
    Catch
      UpdateFlowerVariety = False
    Finally
      ' cmd was created at declaration, so it is never Nothing here, even when Open failed before
      ' the real command was built.
      cmd.Dispose()
      sqlConnection1.Close()
      sqlConnection1.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Deletes the tblFlowers row with this FlowerId. It returns True even if no such row existed,
  ''' and False if the statement throws.
  ''' </summary>
  Public Function DeleteFlowerVariety(ByVal FlowerId As Integer) As Boolean

    Dim sqlConnection1 As New SqlConnection(ConnString)
    Dim cmd As New SqlCommand
    Dim strQuery As String = "DELETE FROM tblFlowers WHERE FlowerId = " & FlowerId.ToString

    Try
      sqlConnection1.Open()
      cmd = New SqlCommand(strQuery, sqlConnection1)
      cmd.ExecuteNonQuery()
      DeleteFlowerVariety = True
    Catch
      DeleteFlowerVariety = False
    Finally
      cmd.Dispose()
      sqlConnection1.Close()
      sqlConnection1.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Returns the colors linked to one flower type through tblFlowerTypesAndColors, sorted by color
  ''' name. It returns an empty list when the type has no links.
  ''' </summary>
  Public Function GetFlowerTypesAndColors(ByVal FlowerTypeId As Integer) As List(Of FlowerColor)

    Dim sqlConnection1 As New SqlConnection(ConnString)
    Dim cmd As New SqlCommand
    Dim objReader As SqlDataReader = Nothing
    Dim sqlQuery As String
    Dim objFlowerColor As FlowerColor
    Dim objList As New List(Of FlowerColor)

    sqlQuery = "  SELECT * "
    sqlQuery &= " FROM tblFlowerColors INNER JOIN"
    sqlQuery &= "  tblFlowerTypesAndColors ON tblFlowerColors.ColorId = tblFlowerTypesAndColors.ColorId"
    sqlQuery &= " WHERE tblFlowerTypesAndColors.TypeId = " & FlowerTypeId.ToString
    sqlQuery &= " ORDER BY tblFlowerColors.Name"

    ' The connection is opened before the Try, and the reader is closed before the connection in
    ' Finally.
    sqlConnection1.Open()
    cmd.Connection = sqlConnection1
    cmd.CommandText = sqlQuery

    Try
      objReader = cmd.ExecuteReader()
      Do While objReader.Read
        objFlowerColor = LoadFlowerColor(objReader)
        objList.Add(objFlowerColor)
      Loop
    Catch ex As Exception
      ' Rethrows to the caller after Finally has released the reader, command and connection.
      Throw ex
    Finally
      If objReader IsNot Nothing Then
        If Not objReader.IsClosed Then
          objReader.Close()
        End If
      End If
      sqlConnection1.Close()
      sqlConnection1.Dispose()
      cmd.Dispose()
    End Try

    Return objList

  End Function


  ''' <summary>
  ''' Same join as the single-type GetFlowerTypesAndColors, but keeps only rows with Active = 1.
  ''' Because only one TypeId is selected, the ORDER BY effectively sorts by color name alone.
  ''' </summary>
  Public Function GetActiveFlowerColors(ByVal FlowerTypeId As Integer) As List(Of FlowerColor)

    Dim sqlConnection1 As New SqlConnection(ConnString)
    Dim cmd As New SqlCommand
    Dim objReader As SqlDataReader = Nothing
    Dim sqlQuery As String
    Dim objFlowerColor As FlowerColor
    Dim objList As New List(Of FlowerColor)

    sqlQuery = "SELECT *  FROM tblFlowerColors "
    sqlQuery &= "INNER JOIN  tblFlowerTypesAndColors ON tblFlowerColors.ColorId = tblFlowerTypesAndColors.ColorId "
    sqlQuery &= "WHERE tblFlowerTypesAndColors.TypeId= " & FlowerTypeId.ToString & " AND Active=1 "
    sqlQuery &= "ORDER BY tblFlowerTypesAndColors.TypeId, tblFlowerColors.Name"

    sqlConnection1.Open()
    cmd.Connection = sqlConnection1
    cmd.CommandText = sqlQuery

    Try
      objReader = cmd.ExecuteReader()
      Do While objReader.Read
        objFlowerColor = LoadFlowerColor(objReader)
        objList.Add(objFlowerColor)
      Loop
    Catch ex As Exception
      Throw ex
    Finally
      If objReader IsNot Nothing Then
        If Not objReader.IsClosed Then
          objReader.Close()
        End If
      End If
      sqlConnection1.Close()
      sqlConnection1.Dispose()
      cmd.Dispose()
    End Try

    Return objList

  End Function

  ''' <summary>
  ''' Returns the colors linked to any of several flower types, given as one delimited string of
  ''' type ids.
  ''' </summary>
  Public Function GetFlowerTypesAndColors(ByVal FlowerTypesIds As String) As List(Of FlowerColor)

    Dim sqlConnection1 As New SqlConnection(ConnString)
    Dim cmd As New SqlCommand
    Dim objReader As SqlDataReader = Nothing
    Dim sqlQuery As String
    Dim objFlowerColor As FlowerColor
    Dim objList As New List(Of FlowerColor)

    ' The last character is dropped before splitting, so the string must end with exactly one
    ' separator. For example "3,7,12," gives "3", "7" and "12". An empty string makes Substring
    ' throw.
    Dim typeIds() As String = FlowerTypesIds.Substring(0, FlowerTypesIds.Length - 1).Split(","c)
    Dim typeParams As New List(Of String)
    For j As Integer = 0 To typeIds.Length - 1
      typeParams.Add("@TypeId" & j.ToString)
      ' Each trimmed id becomes its own named parameter, @TypeId0, @TypeId1 and so on.
      ' AddWithValue sends it as text, which SQL Server converts when comparing it with TypeId.
      cmd.Parameters.AddWithValue("@TypeId" & j.ToString, typeIds(j).Trim)
    Next

    sqlQuery = "SELECT *  FROM tblFlowerColors "
    sqlQuery &= "INNER JOIN  tblFlowerTypesAndColors ON tblFlowerColors.ColorId = tblFlowerTypesAndColors.ColorId "
    ' Only placeholder names go into the SQL text, for example "IN (@TypeId0,@TypeId1,@TypeId2)".
    sqlQuery &= "WHERE tblFlowerTypesAndColors.TypeId IN (" & String.Join(",", typeParams) & ") "
    ' Rows are grouped by type, then sorted by color name. A color linked to two of the requested
    ' types appears once for each type.
    sqlQuery &= "ORDER BY tblFlowerTypesAndColors.TypeId, tblFlowerColors.Name"

    sqlConnection1.Open()
    cmd.Connection = sqlConnection1
    cmd.CommandText = sqlQuery

    Try
      objReader = cmd.ExecuteReader()
      Do While objReader.Read
        objFlowerColor = LoadFlowerColor(objReader)
        objList.Add(objFlowerColor)
      Loop
    Catch ex As Exception
      Throw ex
    Finally
      If objReader IsNot Nothing Then
        If Not objReader.IsClosed Then
          objReader.Close()
        End If
      End If
      sqlConnection1.Close()
      sqlConnection1.Dispose()
      cmd.Dispose()
    End Try

    Return objList
  End Function

  ''' <summary>
  ''' Like the single-type GetFlowerTypesAndColors, but leaves out colors flagged IsGenericColor.
  ''' </summary>
  Public Function GetNonGenericColorsByFlowerType(ByVal FlowerTypeId As Integer) As List(Of FlowerColor)

    Dim sqlConnection1 As New SqlConnection(ConnString)
    Dim cmd As New SqlCommand
    Dim objReader As SqlDataReader = Nothing
    Dim sqlQuery As String
    Dim objFlowerColor As FlowerColor
    Dim objList As New List(Of FlowerColor)

    sqlQuery = "  SELECT * FROM tblFlowerColors INNER JOIN "
    sqlQuery &= "  tblFlowerTypesAndColors ON tblFlowerColors.ColorId = tblFlowerTypesAndColors.ColorId"
    sqlQuery &= " WHERE tblFlowerTypesAndColors.TypeId = " & FlowerTypeId.ToString & " AND tblFlowerColors.IsGenericColor = 0"
    sqlQuery &= " ORDER BY tblFlowerColors.Name"

    sqlConnection1.Open()
    cmd.Connection = sqlConnection1
    cmd.CommandText = sqlQuery

    Try
      objReader = cmd.ExecuteReader()
      Do While objReader.Read
        objFlowerColor = LoadFlowerColor(objReader)
        objList.Add(objFlowerColor)
      Loop
    Catch ex As Exception
      Throw ex
    Finally
      If objReader IsNot Nothing Then
        If Not objReader.IsClosed Then
          objReader.Close()
        End If
      End If
      sqlConnection1.Close()
      sqlConnection1.Dispose()
      cmd.Dispose()
    End Try

    Return objList

  End Function

  ''' <summary>
  ''' Looks up the link row for one exact type and color pair and maps it with LoadThinFlower. It
  ''' returns Nothing when the pair is not linked, and only the first row if several match.
  ''' </summary>
  Public Function GetFlowerTypesAndColors(ByVal FlowerTypeId As Integer, ByVal FlowerColorId As Integer) As ThinFlower

    Dim sqlConnection1 As New SqlConnection(ConnString)
    Dim cmd As New SqlCommand
    Dim objReader As SqlDataReader = Nothing
    Dim sqlQuery As String

    sqlQuery = "SELECT  * "
    sqlQuery &= " FROM tblFlowerTypesAndColors "
    sqlQuery &= " WHERE TypeId = " & FlowerTypeId.ToString & " AND ColorId = " & FlowerColorId.ToString

    sqlConnection1.Open()
    cmd.Connection = sqlConnection1
    cmd.CommandText = sqlQuery

    Try
      objReader = cmd.ExecuteReader()
      If objReader.Read Then
        ' Returning from inside Try still runs Finally, so the reader is read by LoadThinFlower
        ' before it is closed.
        Return LoadThinFlower(objReader)
      Else
        Return Nothing
      End If
    Catch ex As Exception
      Throw ex
    Finally
      If objReader IsNot Nothing Then
        If Not objReader.IsClosed Then
          objReader.Close()
        End If
      End If
      sqlConnection1.Close()
      sqlConnection1.Dispose()
      cmd.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' FlowerId is written as the TypeId of each link. A single command is reused for every color,
  ''' with its parameters cleared before each insert.
  ''' </summary>
  Public Function InsertFlowerTypesAndColors(ByVal FlowerId As Integer, ByVal Colors As String) As Boolean

    Dim sqlConnection1 As New SqlConnection(ConnString)
    Dim cmd As New SqlCommand
    Dim sqlQuery As String
    Dim objColors() As String
    Dim i As Integer

    Try
      sqlConnection1.Open()
      cmd.Connection = sqlConnection1
      cmd.CommandType = CommandType.Text

      If Colors <> "" Then
        ' Colors Contains ""1","4","5"" like string. See Controls_FlowerTypesAndColors.
        objColors = Colors.Split(","c)
        For i = 0 To objColors.Length - 1
          ' The empty Catch skips any color whose insert fails, such as an existing pair or a
          ' value that does not convert. The loop goes on, and the method can still return True.
          Try
            sqlQuery = "INSERT INTO tblFlowerTypesAndColors (TypeId, ColorId) VALUES "
            sqlQuery &= "(" & FlowerId.ToString & ", @ColorId)"
            cmd.CommandText = sqlQuery
            cmd.Parameters.Clear()
            ' Each piece is sent exactly as split, without trimming, so surrounding spaces or
            ' quotes reach SQL Server unchanged.
            cmd.Parameters.AddWithValue("@ColorId", objColors(i))
            cmd.ExecuteNonQuery()
          Catch
          End Try
        Next
      End If

      ' False is returned only when something outside the per-color Try fails, such as opening the
      ' connection.
      InsertFlowerTypesAndColors = True
    Catch ex As Exception
      InsertFlowerTypesAndColors = False
    Finally
      sqlConnection1.Close()
      cmd.Dispose()
      sqlConnection1.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Removes the links between one type (FlowerId) and each listed color, using one parameterized
  ''' DELETE per color.
  ''' </summary>
  Public Function DeleteFlowerTypesAndColors(ByVal FlowerId As Integer, ByVal Colors As String) As Boolean

    Dim sqlConnection1 As New SqlConnection(ConnString)
    Dim cmd As New SqlCommand
    Dim sqlQuery As String
    Dim objColors() As String
    Dim i As Integer

    Try
      sqlConnection1.Open()
      cmd.Connection = sqlConnection1
      cmd.CommandType = CommandType.Text

      If Colors <> "" Then
        ' Colors Contains ""1","4","5"" like string. See Controls_FlowerTypesAndColors.
        objColors = Colors.Split(","c)
        ' There is no per-color Try here and no transaction. The first failing delete ends the
        ' loop and the method returns False, while deletes that already ran stay committed.
        For i = 0 To objColors.Length - 1
          sqlQuery = "DELETE FROM tblFlowerTypesAndColors "
          sqlQuery &= "WHERE TypeId = " & FlowerId.ToString
          sqlQuery &= " AND ColorId = @ColorId"
          cmd.CommandText = sqlQuery
          cmd.Parameters.Clear()
          cmd.Parameters.AddWithValue("@ColorId", objColors(i))
          cmd.ExecuteNonQuery()
        Next
      End If
      ' True also covers an empty Colors string, where nothing is deleted, and colors that had no
      ' link.
      DeleteFlowerTypesAndColors = True
    Catch ex As Exception
      DeleteFlowerTypesAndColors = False
    Finally
      sqlConnection1.Close()
      cmd.Dispose()
      sqlConnection1.Dispose()
    End Try

  End Function


#End Region

#Region "External Sources"

  ''' <summary>
  ''' Finds the local flower type imported from company OwnerId under that company's ForeignId. It
  ''' returns Nothing when there is no match, and the first row if several match.
  ''' </summary>
  Public Function GetFlowerTypeExternal(ByVal FlowerType As FlowerType) As FlowerType
    Dim sqlConnection1 As New SqlConnection(ConnString)
    Dim cmd As New SqlCommand
    Dim objReader As IDataReader = Nothing
    Dim sqlQuery As String

    sqlQuery = "SELECT * from tblFlowerTypes WHERE OwnerCompanyId = " + FlowerType.OwnerId.ToString
    sqlQuery &= " AND ForeignId = " & FlowerType.ForeignId.ToString

    sqlConnection1.Open()
    cmd.Connection = sqlConnection1
    cmd.CommandText = sqlQuery

    Try
      objReader = cmd.ExecuteReader()
      If objReader.Read Then
        Return LoadFlowerType(objReader)
      Else
        Return Nothing
      End If
    Catch ex As Exception
      Throw ex
    Finally
      If objReader IsNot Nothing Then
        If (Not objReader.IsClosed) Then
          objReader.Close()
        End If
      End If
      sqlConnection1.Close()
      sqlConnection1.Dispose()
      cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Same lookup as GetFlowerTypeExternal, against tblFlowerColors, mapped with LoadFlowerColor.
  ''' </summary>
  Public Function GetFlowerColorExternal(ByVal FlowerColor As FlowerColor) As FlowerColor
    Dim sqlConnection1 As New SqlConnection(ConnString)
    Dim cmd As New SqlCommand
    Dim objReader As IDataReader = Nothing
    Dim sqlQuery As String

    sqlQuery = "SELECT * from tblFlowerColors WHERE OwnerCompanyId = " + FlowerColor.OwnerId.ToString
    sqlQuery &= " AND ForeignId = " & FlowerColor.ForeignId.ToString

    sqlConnection1.Open()
    cmd.Connection = sqlConnection1
    cmd.CommandText = sqlQuery

    Try
      objReader = cmd.ExecuteReader()
      If objReader.Read Then
        Return LoadFlowerColor(objReader)
      Else
        Return Nothing
      End If
    Catch ex As Exception
      Throw ex
    Finally
      If objReader IsNot Nothing Then
        If (Not objReader.IsClosed) Then
          objReader.Close()
        End If
      End If
      sqlConnection1.Close()
      sqlConnection1.Dispose()
      cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Same lookup against tblFlowerGrades, mapped with LoadFlowerGrade.
  ''' </summary>
  Public Function GetFlowerGradeExternal(ByVal FlowerGrade As FlowerGrade) As FlowerGrade
    Dim sqlConnection1 As New SqlConnection(ConnString)
    Dim cmd As New SqlCommand
    Dim objReader As IDataReader = Nothing
    Dim sqlQuery As String

    sqlQuery = "SELECT * from tblFlowerGrades WHERE OwnerCompanyId = " + FlowerGrade.OwnerId.ToString
    sqlQuery &= " AND ForeignId = " & FlowerGrade.ForeignId.ToString

    sqlConnection1.Open()
    cmd.Connection = sqlConnection1
    cmd.CommandText = sqlQuery

    Try
      objReader = cmd.ExecuteReader()
      If objReader.Read Then
        Return LoadFlowerGrade(objReader)
      Else
        Return Nothing
      End If
    Catch ex As Exception
      Throw ex
    Finally
      If objReader IsNot Nothing Then
        If (Not objReader.IsClosed) Then
          objReader.Close()
        End If
      End If
      sqlConnection1.Close()
      sqlConnection1.Dispose()
      cmd.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Same lookup against tblFlowers, mapped with LoadFlowerVariety.
  ''' </summary>
  Public Function GetFlowerVarietyExternal(ByVal FlowerVariety As FlowerVariety) As FlowerVariety
    Dim sqlConnection1 As New SqlConnection(ConnString)
    Dim cmd As New SqlCommand
    Dim objReader As IDataReader = Nothing
    Dim sqlQuery As String

    sqlQuery = "SELECT * from tblFlowers WHERE OwnerCompanyId = " + FlowerVariety.OwnerId.ToString
    sqlQuery &= " AND ForeignId = " & FlowerVariety.ForeignId.ToString

    sqlConnection1.Open()
    cmd.Connection = sqlConnection1
    cmd.CommandText = sqlQuery

    Try
      objReader = cmd.ExecuteReader()
      If objReader.Read Then
        Return LoadFlowerVariety(objReader)
      Else
        Return Nothing
      End If
    Catch ex As Exception
      Throw ex
    Finally
      If objReader IsNot Nothing Then
        If (Not objReader.IsClosed) Then
          objReader.Close()
        End If
      End If
      sqlConnection1.Close()
      sqlConnection1.Dispose()
      cmd.Dispose()
    End Try
  End Function


#End Region

  ''' <summary>
  ''' Try to find some flower variety given either complete or partial denormalized info (Type, Grade, COlor, Variety).
  ''' </summary>
  ''' <param name="dtFlowerRecipes"></param>
  ''' <param name="ContextCommand"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function FindFlowerRecipes(ByVal dtFlowerRecipes As DataTable, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As DataTable

    ' These stay Nothing when the caller passes a ContextCommand. The Finally block only touches
    ' them when this method created them.
    Dim objConnection As SqlClient.SqlConnection = Nothing
    Dim objCommand As SqlClient.SqlCommand = Nothing
    Dim objDataAdapter As SqlClient.SqlDataAdapter = Nothing

    Dim dtFlowerRecipeIds As New DataTable

    ' Without ContextCommand the method makes and owns its connection. With it, the statement runs
    ' on the caller's command, connection and any transaction attached to it.
    If ContextCommand Is Nothing Then
      objConnection = New SqlClient.SqlConnection(ConnString)
      objCommand = New SqlClient.SqlCommand
      objConnection.Open()
      objCommand.Connection = objConnection
    Else
      objCommand = ContextCommand
    End If
    objCommand.CommandType = System.Data.CommandType.StoredProcedure
    objCommand.CommandText = "GetFlowerRecipeIds"

    ' SqlDbType.Structured sends the DataTable as a table-valued parameter. Its columns must match
    ' the table type that GetFlowerRecipeIds declares for @FlowerRecipe.
    Dim objParam As New SqlClient.SqlParameter("@FlowerRecipe", dtFlowerRecipes)
    objParam.Direction = ParameterDirection.Input
    objParam.SqlDbType = SqlDbType.Structured

    objCommand.Parameters.Add(objParam)

    Try

      objDataAdapter = New SqlClient.SqlDataAdapter(objCommand)
      ' Fill uses the already open connection and leaves it open. It copies whatever the procedure
      ' selects into dtFlowerRecipeIds unchanged.
      objDataAdapter.Fill(dtFlowerRecipeIds)

    Catch ex As Exception

      Throw ex

    Finally

      ' Only the connection and command created here are closed and disposed. A caller's command
      ' and connection are left as they are.
      If ContextCommand Is Nothing Then
        objConnection.Close()
        objCommand.Dispose()
        objConnection.Dispose()
      End If

    End Try

    ' The table may come back with no rows if the procedure finds no match.
    Return dtFlowerRecipeIds

  End Function

  ''' <summary>
  ''' Try to find a flower variety given its denormalized components Type, Grade, Color, Variety. If nothing is found
  ''' the procedure returns -1.
  ''' </summary>
  ''' <param name="FlowerRecipes"></param>
  ''' <param name="ContextCommand"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function FindFlowerRecipe(ByVal FlowerRecipes As FlowerRecipe, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As Integer

    Dim strQuery As String = ""
    Dim objConnection As SqlClient.SqlConnection = Nothing
    Dim objCommand As SqlClient.SqlCommand = Nothing
    Dim flowerRecipeId As Integer = 0

    ' Returns -1 without calling the database when there are no components.
    If FlowerRecipes.FlowerComponents Is Nothing OrElse FlowerRecipes.FlowerComponents.Count = 0 Then Return -1

    ' Let's create a data table first since Sql Server does not allow empty table valued Parameters.
    Dim dtFlowerRecipes As New DataTable

    ' Column order and types must match the table type of @FlowerRecipe. Id, SequenceNumber and
    ' GramsPerStems are left as DBNull for every row.
    dtFlowerRecipes.Columns.Add("Id", System.Type.GetType("System.Int32"))
    dtFlowerRecipes.Columns.Add("SequenceNumber", System.Type.GetType("System.Int32"))
    dtFlowerRecipes.Columns.Add("TypeId", System.Type.GetType("System.Int32"))
    dtFlowerRecipes.Columns.Add("GradeId", System.Type.GetType("System.Int32"))
    dtFlowerRecipes.Columns.Add("ColorId", System.Type.GetType("System.Int32"))
    dtFlowerRecipes.Columns.Add("VarietyId", System.Type.GetType("System.Int32"))
    dtFlowerRecipes.Columns.Add("Stems", System.Type.GetType("System.Decimal"))
    dtFlowerRecipes.Columns.Add("GramsPerStems", System.Type.GetType("System.Decimal"))

    ' Each component gives one row with its type, grade, color and variety ids and its Quantity as
    ' Stems. Every one of Flower, Type, Grade, Color and Variety must be set, or accessing them
    ' throws.
    For Each objFlowerComponent As ThinFlowerComponent In FlowerRecipes.FlowerComponents
      Dim dr As DataRow = dtFlowerRecipes.NewRow()
      dr("TypeId") = objFlowerComponent.Flower.Type.Id
      dr("GradeId") = objFlowerComponent.Flower.Grade.Id
      dr("ColorId") = objFlowerComponent.Flower.Color.Id
      dr("VarietyId") = objFlowerComponent.Flower.Variety.Id
      dr("Stems") = objFlowerComponent.Quantity
      dtFlowerRecipes.Rows.Add(dr)
    Next

    If ContextCommand Is Nothing Then
      objConnection = New SqlClient.SqlConnection(ConnString)
      objCommand = New SqlClient.SqlCommand
      objConnection.Open()
      objCommand.Connection = objConnection
      objCommand.CommandType = System.Data.CommandType.StoredProcedure
    Else
      objCommand = ContextCommand
    End If
    ' Saves the caller's CommandType so Finally can restore it. For a command built here it is
    ' already StoredProcedure.
    Dim prevCt As System.Data.CommandType = objCommand.CommandType
    objCommand.CommandType = System.Data.CommandType.StoredProcedure
    objCommand.CommandText = "GetFlowerRecipeId"

    Dim objParam As New SqlClient.SqlParameter("@FlowerRecipe", dtFlowerRecipes)
    objParam.Direction = ParameterDirection.Input
    objParam.SqlDbType = SqlDbType.Structured

    objCommand.Parameters.Add(objParam)

    Dim dataAdapter As New SqlClient.SqlDataAdapter
    Dim ds As New DataSet
    Dim dt As New DataTable

    dataAdapter.SelectCommand = objCommand
    Try
      ' Each result set of GetFlowerRecipeId becomes a table in ds. Only the first one is read
      ' below.
      dataAdapter.Fill(ds)
    Catch ex As Exception
      Throw ex
    Finally
      ' Clears every parameter on the command, including any the caller had added, and restores
      ' CommandType. CommandText stays "GetFlowerRecipeId".
      objCommand.Parameters.Clear()
      objCommand.CommandType = prevCt
      If ContextCommand Is Nothing Then
        objConnection.Close()
        objCommand.Dispose()
        objConnection.Dispose()
      End If
    End Try

    ' The id comes from FlowerRecipeId in the first row of the first result set. For example, a
    ' returned 42 gives 42, no rows give -1, and a NULL value makes Integer.Parse throw.
    If ds IsNot Nothing AndAlso ds.Tables.Count >= 1 Then
      dt = ds.Tables(0)
      If dt IsNot Nothing AndAlso dt.Rows.Count >= 1 Then
        flowerRecipeId = Integer.Parse(dt.Rows(0)("FlowerRecipeId").ToString)
      Else
        flowerRecipeId = -1
      End If
    Else
      flowerRecipeId = -1
    End If

    Return flowerRecipeId

  End Function

End Class

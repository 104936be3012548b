' Resolves flower descriptions against the database and reads flower data and integration codes
' for DBManagerFlowers. The Check methods turn variety, color, type and grade names into ids
' through single-value lookups. They write those ids back into the flower objects and stop at the
' first name not found; CheckFlowers does this for each recipe component and records which part
' failed. The Get methods go the other way: they assemble a flower from its four part ids and then
' look up its integration code, which needs those part ids already set. FindFlowerRecipeOld
' matches a set of components to an existing recipe id, and each method opens and disposes its own
' connection.
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports System.Drawing
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Companies.DataAccess

Partial Public Class DBManagerFlowers
    Inherits DBManagerCommon

#Region "Methods"

    ''' <summary>
    ''' Returns the id of a recipe in tblFlowerRecipes whose rows match the given components
    ''' exactly, or -1. It first collects recipes holding at least one matching row. It then keeps a
    ''' candidate only if every component has a row with the same four part ids and stem count, and
    ''' only if the recipe's total stems equal the components' total. Example: A×10 and B×5 total
    ''' 15; a recipe with A×10, B×5 and C×3 passes the per-component check but sums to 18 and is
    ''' rejected.
    ''' </summary>
    Public Function FindFlowerRecipeOld(ByVal FlowerRecipes As FlowerRecipe) As Integer

        Dim SQL As String

        ' Collects one parenthesized condition per component joined by OR; it starts as Nothing,
        ' which string concatenation treats as empty.
        Dim Distintos As String

        Dim connection As New SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        ' Total stems across all components, compared later with the recipe's SUM(Stems).
        Dim Qty As Integer = 0
        ' Recipe id under test; it is left as the matching id on success and reset to -1 when no
        ' candidate passes.
        Dim Group As Integer = -1

        Dim GroupOK As Boolean = False
        Dim GroupsFound As New List(Of Integer)

        Dim dr As SqlDataReader
        Dim FoundGroupIds As New List(Of Integer)
        Dim StemsFound As New List(Of Integer)


        SQL = "SELECT FlowerRecipeId FROM tblFlowerRecipes WHERE "


        For Each FC As ThinFlowerComponent In FlowerRecipes.FlowerComponents

            Distintos = Distintos & "("

            Distintos = Distintos & "TypeId = " & FC.Flower.Type.Id
            Distintos = Distintos & " AND GradeId = " & FC.Flower.Grade.Id
            Distintos = Distintos & " AND ColorId = " & FC.Flower.Color.Id
            Distintos = Distintos & " AND VarietyId = " & FC.Flower.Variety.Id
            Distintos = Distintos & " AND Stems = " & FC.Quantity


            Distintos = Distintos & ") OR "

            Qty = Qty + FC.Quantity

        Next

        ' Drops the final 'OR ' from the trailing ') OR ', leaving ') '. With no components the
        ' string is empty and Left gets a negative length, so at least one component is needed.
        Distintos = Left(Distintos, Len(Distintos) - 3)
        ' GROUP BY returns each recipe id once even when several of its rows match.
        SQL = SQL & Distintos & " GROUP BY FlowerRecipeId"

        connection.Open()
        cmd.Connection = connection


        Try

            cmd.CommandText = SQL

            dr = cmd.ExecuteReader

            While dr.Read
                FoundGroupIds.Add(CInt(dr("FlowerRecipeId")))
            End While

            dr.Close()
            cmd.Dispose()

            ' Candidates are tested in the order the reader returned them, and the first to pass
            ' both checks wins because Exit For leaves this loop with Group still set.
            For Each GroupId As Integer In FoundGroupIds


                Group = GroupId
                GroupOK = True

                ' Every component must find its own row in this recipe; the first miss marks the
                ' candidate as failed and skips the remaining components.
                For Each FC As ThinFlowerComponent In FlowerRecipes.FlowerComponents

                    SQL = "SELECT Stems FROM tblFlowerRecipes WHERE "
                    SQL = SQL & "FlowerRecipeId = " & Group.ToString
                    SQL = SQL & " AND ("

                    SQL = SQL & "TypeId = " & FC.Flower.Type.Id
                    SQL = SQL & " AND GradeId = " & FC.Flower.Grade.Id
                    SQL = SQL & " AND ColorId = " & FC.Flower.Color.Id
                    SQL = SQL & " AND VarietyId = " & FC.Flower.Variety.Id
                    SQL = SQL & " AND Stems = " & FC.Quantity

                    SQL = SQL & ")"

                    StemsFound.Clear()

                    cmd.CommandText = SQL

                    ' All queries here share one connection, and SqlConnection by default allows
                    ' one open reader, so each reader is closed before the next ExecuteReader.
                    dr = cmd.ExecuteReader

                    While dr.Read
                        StemsFound.Add(CInt(dr("Stems")))
                    End While

                    dr.Close()
                    cmd.Dispose()

                    If StemsFound.Count = 0 Then

                        GroupOK = False
                        Exit For

                    End If

                Next

                ' Only a recipe containing all the components gets its total checked.
                If GroupOK Then

                    ' Comprueba la cantidad de tallos encontrados
                    SQL = "SELECT SUM(Stems) AS Stems FROM tblFlowerRecipes WHERE " & _
                    "FlowerRecipeId = " & Group.ToString
                    StemsFound.Clear()

                    cmd.CommandText = SQL

                    dr = cmd.ExecuteReader

                    While dr.Read
                        StemsFound.Add(CInt(dr("Stems")))
                    End While

                    dr.Close()
                    cmd.Dispose()

                    ' The recipe has rows here, so SUM yields a single value at index 0. Equal
                    ' totals leave no stems for rows beyond the matched ones, so the search stops
                    ' with Group holding this id.
                    If StemsFound(0) = Qty Then

                        Exit For

                    Else
                        GroupOK = False

                    End If

                End If

            Next

            ' Covers both an empty candidate list and a last candidate that failed, since Group
            ' otherwise keeps the last id tried.
            If Not GroupOK Then
                Group = -1
            End If

        Catch ex As Exception

            Throw ex

        Finally

            connection.Close()
            cmd.Dispose()
            connection.Dispose()

        End Try

        Return Group

    End Function

    ''' <summary>
    ''' Maps each component's variety, color, type and grade names to ids, in that order, writing
    ''' each id into the component's flower as soon as it is found. The first name not found sets
    ''' Result.Done to False, puts a message naming that part in EventLog and stops the whole list.
    ''' Earlier components, and earlier parts of the failing one, keep their new ids. An empty list
    ''' runs no lookup and returns the response as constructed.
    ''' </summary>
    Public Function CheckFlowers(ByRef ThinFlowerComponents As List(Of ThinFlowerComponent)) As ExecutionResponse

        Dim Result As New ExecutionResponse
        ' These receive looked-up ids; each is copied into the flower only after its own lookup
        ' succeeded, so a value left from a previous component is never written.
        Dim Id As Integer, ExternalColorId As Integer, ExternalTypeId As Integer, ExternalGradeId As Integer

        For Each fc As ThinFlowerComponent In ThinFlowerComponents

            Result.Done = CheckFlowerVariety(fc.Flower.Variety.Name, Id)

            If Result.Done Then
                fc.Flower.Variety.Id = Id
                Result.Done = CheckFlowerColor(fc.Flower.Color.Name, ExternalColorId)
            Else
                ' The id in this message, and in the ones below, is the id the flower came in
                ' with, since it is overwritten only after a successful lookup.
                Result.EventLog = "Error: Destination database does not contain a variety: name = '" & fc.Flower.Variety.Name.Trim & "' & id = '" & fc.Flower.Variety.Id.ToString & "'." & vbNewLine
                Exit For
            End If

            If Result.Done Then
                fc.Flower.Color.Id = ExternalColorId
                Result.Done = CheckFlowerType(fc.Flower.Type.Name, ExternalTypeId)
            Else
                Result.EventLog = "Error: Destination database does not contain a color: name = '" & fc.Flower.Color.Name.Trim & "' & id = '" & fc.Flower.Color.Id.ToString & "'." & vbNewLine
                Exit For
            End If

            If Result.Done Then
                fc.Flower.Type.Id = ExternalTypeId
                Result.Done = CheckFlowerGrade(fc.Flower.Grade.Name, ExternalGradeId)
            Else
                Result.EventLog = "Error: Destination database does not contain a flower type: name = '" & fc.Flower.Type.Name.Trim & "' & id = '" & fc.Flower.Type.Id.ToString & "'." & vbNewLine
                Exit For
            End If

            If Not Result.Done Then
                Result.EventLog = "Error: Destination database does not contain a flower grade: name = '" & fc.Flower.Grade.Name.Trim & "' & id = '" & fc.Flower.Grade.Id.ToString & "'." & vbNewLine
                Exit For
            End If

            ' Grade id is written last, only after all four lookups for this component succeeded.
            fc.Flower.Grade.Id = ExternalGradeId

        Next

        Return Result

    End Function

    ''' <summary>
    ''' Looks up a variety by its trimmed name in tblFlowers. It returns True with the FlowerId in
    ''' ExternalVarietyId, or False leaving that argument untouched when no row matches.
    ''' ExecuteScalar reads the first column of the first row, so with several matches one is taken
    ''' with no ordering.
    ''' </summary>
    Public Function CheckFlowerVariety(ByVal Variety As String, ByRef ExternalVarietyId As Integer) As Boolean

        Dim connection As New SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim SQL As String = ""
        Dim Result As Object

        SQL = " SELECT FlowerId FROM tblFlowers WHERE Variety = @Variety"
        cmd.Parameters.AddWithValue("@Variety", Variety.Trim())

        connection.Open()
        cmd.CommandText = SQL
        cmd.Connection = connection

        Try

            Result = cmd.ExecuteScalar()

            If Result Is Nothing Then
                Return False
            Else
                ExternalVarietyId = CInt(Result)
                Return True
            End If

        Catch ex As Exception

            Throw ex

        Finally

            connection.Close()
            cmd.Dispose()
            connection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Resolves one flower's parts the same way as CheckFlowers, but returns only a Boolean and
    ''' logs nothing. A variety id of -1 skips the variety lookup and keeps -1, so a flower without
    ''' a variety is still checked on color, type and grade. Each later lookup runs only if the
    ''' earlier ones succeeded, and ids found before a failure are already written.
    ''' </summary>
    Public Function CheckFlower(ByRef Flower As Flower) As Boolean

        Dim Result As Boolean
        Dim ColorId As Integer, VarietyId As Integer, TypeId As Integer, GradeId As Integer

        If Flower.Variety.Id = -1 Then

            Result = True
            VarietyId = -1

        Else

            Result = CheckFlowerVariety(Flower.Variety.Name, VarietyId)

        End If

        If Result Then
            Flower.Variety.Id = VarietyId
            Result = CheckFlowerColor(Flower.Color.Name, ColorId)
        End If

        If Result Then
            Flower.Color.Id = ColorId
            Result = CheckFlowerType(Flower.Type.Name, TypeId)
        End If

        If Result Then
            Flower.Type.Id = TypeId
            Result = CheckFlowerGrade(Flower.Grade.Name, GradeId)
        End If

        If Result Then
            Flower.Grade.Id = GradeId
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Same pattern as CheckFlowerVariety against tblFlowerColors by trimmed name; ExternalColorId
    ''' is set only when a row is found.
    ''' </summary>
    Public Function CheckFlowerColor(ByVal Color As String, ByRef ExternalColorId As Integer) As Boolean

        Dim connection As New SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim SQL As String = ""
        Dim Result As Object

        SQL = " SELECT ColorId FROM tblFlowerColors WHERE Name = @Name"
        cmd.Parameters.AddWithValue("@Name", Color.Trim())

        connection.Open()
        cmd.CommandText = SQL
        cmd.Connection = connection

        Try

            Result = cmd.ExecuteScalar()

            If Result Is Nothing Then
                Return False
            Else
                ExternalColorId = CInt(Result)
                Return True
            End If

        Catch ex As Exception

            Throw ex

        Finally

            connection.Close()
            cmd.Dispose()
            connection.Dispose()

        End Try

    End Function

    Public Function CheckFlowerType(ByVal Type As String, ByRef ExternalTypeId As Integer) As Boolean

        Dim connection As New SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim SQL As String = ""
        Dim Result As Object

        ' Unlike the variety and color lookups, the name is not trimmed and goes into the text
        ' through FormatSQLString rather than a parameter.
        SQL = " SELECT TypeId FROM tblFlowerTypes WHERE Name = " + FormatSQLString(Type)

        connection.Open()
        cmd.CommandText = SQL
        cmd.Connection = connection

        Try

            Result = cmd.ExecuteScalar()

            If Result Is Nothing Then
                Return False
            Else
                ExternalTypeId = CInt(Result)
                Return True
            End If

        Catch ex As Exception

            Throw ex

        Finally

            connection.Close()
            cmd.Dispose()
            connection.Dispose()

        End Try

    End Function

    Public Function CheckFlowerGrade(ByVal Grade As String, ByRef ExternalGradeId As Integer) As Boolean

        Dim connection As New SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim SQL As String = ""
        Dim Result As Object

        ' SELECT * makes ExecuteScalar return the first column of tblFlowerGrades in table order,
        ' and that value becomes ExternalGradeId. The name goes in untrimmed through
        ' FormatSQLString.
        SQL = " SELECT * FROM tblFlowerGrades WHERE Name = " + FormatSQLString(Grade)

        connection.Open()
        cmd.CommandText = SQL
        cmd.Connection = connection

        Try

            Result = cmd.ExecuteScalar()

            If Result Is Nothing Then
                Return False
            Else
                ExternalGradeId = CInt(Result)
                Return True
            End If

        Catch ex As Exception

            Throw ex

        Finally

            connection.Close()
            cmd.Dispose()
            connection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Builds the thin flower for the four part ids and copies it into a new Flower through
    ''' FillFromThinObject.
    ''' </summary>
    Public Function GetFlower(ByVal FlowerTypeId As Integer, ByVal FlowerVarietyId As Integer, ByVal FlowerGradeId As Integer, ByVal FlowerColorId As Integer) As Flower

        Dim myFlower As New Flower

        FillFromThinObject(GetThinFlower(FlowerTypeId, FlowerVarietyId, FlowerGradeId, FlowerColorId), myFlower)

        Return myFlower

    End Function

    ''' <summary>
    ''' Fetches each part by id and then the JALRERIA integration code. The code lookup reads the
    ''' part ids from the flower, so it has to run after the four parts are assigned.
    ''' </summary>
    Public Function GetThinFlower(ByVal FlowerTypeId As Integer, ByVal FlowerVarietyId As Integer, ByVal FlowerGradeId As Integer, ByVal FlowerColorId As Integer) As ThinFlower

        Dim myFlower As New ThinFlower

        ' Id receives the type id passed in; no separate flower id is involved.
        myFlower.Id = FlowerTypeId
        myFlower.Color = GetThinFlowerColor(FlowerColorId)
        myFlower.Variety = GetThinFlowerVariety(FlowerVarietyId)
        myFlower.Type = GetThinFlowerType(FlowerTypeId)
        myFlower.Grade = GetFlowerGrade(FlowerGradeId)
        myFlower.IntegrationCode = GetFlowerIntegrationCode("JALRERIA", "JALRERIA", myFlower)

        Return myFlower

    End Function

    Public Function GetThinFlowerForNewProductModel(ByVal FlowerTypeId As Integer, ByVal FlowerVarietyId As Integer, ByVal FlowerGradeId As Integer, ByVal FlowerColorId As Integer) As ThinFlower

        Dim myFlower As New ThinFlower

        myFlower.Id = FlowerTypeId
        myFlower.Color = GetThinFlowerColor(FlowerColorId)
        myFlower.Variety = GetThinFlowerVariety(FlowerVarietyId)
        myFlower.Type = GetThinFlowerType(FlowerTypeId)
        myFlower.Grade = GetFlowerGrade(FlowerGradeId)
        ' Same assembly as GetThinFlower, but the code comes from the QN standard with the COMM
        ' code type through the view-based lookup.
        myFlower.IntegrationCode = GetFlowerIntegrationCodeForNewProductModel("QN", "COMM", myFlower)

        Return myFlower

    End Function


    ''' <summary>
    ''' Reads the Code for the flower's four part ids from tblJalreRiaFlowersDictionary. No matching
    ''' row gives Nothing, and any failure while opening, querying or converting is swallowed and
    ''' also returns Nothing, so callers cannot tell the two apart.
    ''' </summary>
    Public Function GetFlowerIntegrationCode(ByVal StandardCode As String, ByVal CodeType As String, ByVal Flower As ThinFlower) As String

        ' Only the JALRERIA standard with the JALRERIA code type is served. Any other pair returns
        ' Nothing without a query.
        If StandardCode = "JALRERIA" AndAlso CodeType = "JALRERIA" Then

            '*** Look for the appropriate Code

            Dim connection As New SqlConnection(ConnString)
            Dim cmd As New SqlClient.SqlCommand()
            Dim result As String

            Try
                connection.Open()
                cmd.Connection = connection
                cmd.CommandText = " " & _
                " SELECT Code FROM tblJalreRiaFlowersDictionary WHERE " & _
                "TypeId = " & Flower.Type.Id.ToString & " " & _
                " AND GradeId = " & Flower.Grade.Id.ToString & _
                " AND ColorId = " & Flower.Color.Id.ToString & _
                " AND VarietyId = " & Flower.Variety.Id.ToString

                result = CType(cmd.ExecuteScalar, String)

            Catch
                Return Nothing
            Finally
                connection.Close()
                cmd.Dispose()
                connection.Dispose()

            End Try

            Return result

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Like GetFlowerIntegrationCode, but it reads qryJalreRiaFlowersDictionary and also filters by
    ''' Standard and CodeType, both passed through FormatSQLString. Example:
    ''' GetThinFlowerForNewProductModel passes QN and COMM, so a row with those two values and the
    ''' flower's four ids is needed. Any error returns Nothing.
    ''' </summary>
    Public Function GetFlowerIntegrationCodeForNewProductModel(ByVal StandardCode As String, ByVal CodeType As String, ByVal Flower As ThinFlower) As String

        Dim connection As New SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim result As String

        Try

            connection.Open()
            cmd.Connection = connection
            cmd.CommandText = " " & _
            " SELECT Code FROM qryJalreRiaFlowersDictionary WHERE " & _
            "TypeId = " & Flower.Type.Id.ToString & " " & _
            " AND GradeId = " & Flower.Grade.Id.ToString & _
            " AND ColorId = " & Flower.Color.Id.ToString & _
            " AND VarietyId = " & Flower.Variety.Id.ToString
            cmd.CommandText += " AND Standard = " + FormatSQLString(StandardCode) + _
            " AND CodeType = " + FormatSQLString(CodeType) + _
            ""

            ' The Object from ExecuteScalar is converted to String implicitly; no row gives
            ' Nothing, which leads to the fallback check below.
            result = cmd.ExecuteScalar()

            ' For the EVRIZO code type, in any letter case, a flower without its own code falls
            ' back to a code for the same type, grade and color regardless of variety. With
            ' several such rows, the first returned is used, in no defined order.
            If IsNothing(result) Then
                If UCase(CodeType) = "EVRIZO" Then
                    cmd.Connection = connection
                    cmd.CommandText = " " & _
                    " SELECT Code FROM qryJalreRiaFlowersDictionary WHERE " & _
                    "TypeId = " & Flower.Type.Id.ToString & " " & _
                    " AND GradeId = " & Flower.Grade.Id.ToString & _
                    " AND ColorId = " & Flower.Color.Id.ToString
                    cmd.CommandText += " AND Standard = " + FormatSQLString(StandardCode) + _
                    " AND CodeType = " + FormatSQLString(CodeType) + _
                    ""

                    ' Reuses the same open connection and command with the variety condition left
                    ' out.
                    result = cmd.ExecuteScalar()
                End If
            End If

        Catch
            Return Nothing
        Finally
            connection.Close()
            cmd.Dispose()
            connection.Dispose()
        End Try

        Return result

    End Function


    ''' <summary>
    ''' Returns one code for the flower's type and color under the given standard and code type,
    ''' ignoring grade and variety. TOP 1 without ORDER BY leaves the choice of row to the database.
    ''' Returns Nothing on no match or on any error.
    ''' </summary>
    Public Function GetFlowerIntegrationCodeByTypeAndColor(ByVal StandardCode As String, ByVal CodeType As String, ByVal Flower As ThinFlower) As String


        Dim connection As New SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim result As String

        Try
            connection.Open()
            cmd.Connection = connection
            cmd.CommandText = " " & _
            " SELECT TOP 1 code FROM qryJalreRiaFlowersDictionary WHERE " & _
            "TypeId = " & Flower.Type.Id.ToString & _
            " AND ColorId = " & Flower.Color.Id.ToString
            cmd.CommandText += " AND Standard = " + FormatSQLString(StandardCode) + _
            " AND CodeType = " + FormatSQLString(CodeType) + _
            ""

            result = CType(cmd.ExecuteScalar, String)

        Catch
            Return Nothing
        Finally
            connection.Close()
            cmd.Dispose()
            connection.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Lists the varieties of one type whose primary color is the given color, from qryFlowers
    ''' ordered by variety name. All columns are read, plus Variety again as Name, and each row goes
    ''' through LoadFlowerVariety. Both ids are required here, while the nullable overload lets
    ''' either be omitted.
    ''' </summary>
    Public Function GetFlowerVarieties(ByVal FlowerTypeId As Integer, ByVal FlowerColorId As Integer) As List(Of FlowerVariety)

        Dim connection As New SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        ' Starts as Nothing so the Finally block can tell whether ExecuteReader ever ran.
        Dim dr As SqlDataReader = Nothing
        Dim sql As String
        Dim Results As New List(Of FlowerVariety)

        sql = "SELECT *, Variety AS Name FROM qryFlowers WHERE TypeId = " & FlowerTypeId.ToString()

        sql = sql & " AND PrimaryColorId = " & FlowerColorId.ToString

        sql = sql & " ORDER BY Variety ASC "

        connection.Open()
        cmd.Connection = connection
        cmd.CommandText = sql

        Try
            dr = cmd.ExecuteReader

            While dr.Read()

                Results.Add(LoadFlowerVariety(dr))

            End While

        Catch ex As Exception

            Throw ex

        Finally
            ' The reader is closed before the connection it reads from.
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                End If
            End If
            connection.Close()
            connection.Dispose()
            cmd.Dispose()
        End Try

        Return Results

    End Function

    ''' <summary>
    ''' Lists tblFlowers rows with optional filters and sort. Each argument that has a value adds
    ''' one AND condition after WHERE 1=1, which lets every filter begin with AND; with no filters
    ''' all rows are returned. An isActive of True or False becomes Active = 1 or 0.
    ''' </summary>
    Public Function GetFlowerVarieties(ByVal flowerTypeId As Integer?, ByVal flowerColorId As Integer?, ByVal isActive As Boolean?, sortBy As String, sortMode As String) As List(Of FlowerVariety)

        Dim connection As New SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim Results As New List(Of FlowerVariety)

        Try

            connection.Open()
            cmd.Connection = connection
            cmd.CommandText = "  SELECT * FROM tblFlowers WHERE 1=1"

            If Not IsNothing(isActive) Then
                cmd.CommandText &= " AND Active = " & Convert.ToInt32(CObj(isActive)).ToString()
            End If

            If flowerTypeId.HasValue Then
                cmd.CommandText &= " AND TypeId = " & flowerTypeId.ToString()
            End If

            If flowerColorId.HasValue Then
                cmd.CommandText &= " AND PrimaryColorId = " & flowerColorId.ToString
            End If

            ' Nothing, blanks and any letter case are accepted, so ' desc ' becomes 'DESC' and
            ' Nothing becomes empty. Anything else throws before the query runs, and the Catch
            ' passes the exception on to the caller.
            Dim sortDirection As String = If(sortMode, String.Empty).Trim().ToUpperInvariant()
            If sortDirection <> String.Empty AndAlso sortDirection <> "ASC" AndAlso sortDirection <> "DESC" Then
                Throw New ArgumentException("Invalid sort mode.", "sortMode")
            End If

            ' SortClause receives the raw sortBy and the checked direction and returns the text
            ' appended after the filters.
            cmd.CommandText &= SortClause(sortBy, sortDirection)

            dr = cmd.ExecuteReader

            Do While dr.Read()

                Results.Add(LoadFlowerVariety(dr))

            Loop

        Catch ex As Exception

            Throw ex

        Finally
            ' dr stays Nothing when opening or the sort check failed, so closing the reader is
            ' skipped.
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                End If
            End If
            connection.Close()
            connection.Dispose()
            cmd.Dispose()
        End Try

        Return Results

    End Function


#End Region

End Class

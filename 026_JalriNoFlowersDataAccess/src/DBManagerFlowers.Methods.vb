' Reads flower reference data (varieties, grades, recipe properties, condition types) from SQL
' Server and turns external flower codes into Flower objects. Every method opens its own
' SqlConnection from ConnString and builds its SQL text. It maps rows through LoadFlowerVariety,
' LoadFlowerGrade or inline assignments, then closes the reader, connection and command in a
' Finally block. The code lookups first read type, variety, grade and color ids from dictionary or
' code tables, then hand those ids to GetFlower to build the result. The list readers and
' GetFlowerFromStandardCodes rethrow errors to the caller. The integration-code lookups return
' Nothing on any exception.
Imports JalriNo.Enums
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class DBManagerFlowers
    Inherits DBManagerCommon
    ''' <summary>
    ''' Returns the qryFlowers rows whose FlowerId is in a comma-separated list, sorted by variety.
    ''' Variety is also selected as Name so the row carries a Name column for LoadFlowerVariety.
    ''' </summary>
    Public Function GetFlowerVarietiesByTypeIds(ByVal FlowerIds As String) As List(Of FlowerVariety)
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim strSQL As String
        Dim varietyList As New List(Of FlowerVariety)

        ' The id list is pasted straight into the SQL text, so only digits, commas, spaces and
        ' hyphens may reach it. For example, "3, 7,12" passes, while "3;1" throws
        ' ArgumentException. An empty string skips this check.
        If FlowerIds <> "" AndAlso Not FlowerIds.All(Function(c) (c >= "0"c AndAlso c <= "9"c) OrElse c = ","c OrElse c = " "c OrElse c = "-"c) Then
            Throw New ArgumentException("Invalid flower id list.", "FlowerIds")
        End If

        strSQL = "  SELECT *, Variety AS Name FROM qryFlowers "
        ' When the list is empty no WHERE clause is added, so every row of qryFlowers is returned.
        strSQL += IIf(FlowerIds = "", "", " WHERE FlowerId IN (" + FlowerIds.ToString + ")")
        strSQL += " ORDER BY Variety ASC "

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = strSQL

        Try
            ' Browse through the result set
            dr = cmd.ExecuteReader()
            ' Rows are added in the order the ORDER BY produced, so the returned list stays sorted
            ' by variety.
            While dr.Read()
                Dim objVariety As FlowerVariety = LoadFlowerVariety(dr)
                varietyList.Add(objVariety)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            ' dr is still Nothing if ExecuteReader threw, hence the check before closing it. The
            ' reader is closed before the connection it runs on.
            If Not (dr Is Nothing) Then
                If Not (dr.IsClosed) Then
                    dr.Close()
                End If
            End If

            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return varietyList

    End Function
    ''' <summary>
    ''' Same query shape as GetFlowerVarietiesByTypeIds, but filtered on a single TypeId. The id is
    ''' an Integer turned into text, so it can only add digits and a sign to the SQL.
    ''' </summary>
    Public Function GetFlowerVarietiesByTypeId(ByVal FlowerTypeId As Integer) As List(Of FlowerVariety)
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim strSQL As String
        Dim varietyList As New List(Of FlowerVariety)

        strSQL = "  SELECT *, Variety AS Name FROM qryFlowers WHERE TypeId = " + FlowerTypeId.ToString
        strSQL += " ORDER BY Variety ASC "

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = strSQL

        Try
            ' Browse through the result set
            dr = cmd.ExecuteReader()
            While dr.Read()
                Dim objVariety As FlowerVariety = LoadFlowerVariety(dr)
                varietyList.Add(objVariety)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not (dr Is Nothing) Then
                If Not (dr.IsClosed) Then
                    dr.Close()
                End If
            End If

            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return varietyList

    End Function
    ''' <summary>
    ''' Lists the grades linked to one flower type through the type/grade view, ordered by grade.
    ''' Grade is aliased as Name for LoadFlowerGrade.
    ''' </summary>
    Public Function GetFlowerGrades(ByVal FlowerTypeId As Integer) As List(Of FlowerGrade)
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim strSQL As String
        Dim gradeList As New List(Of FlowerGrade)

        strSQL = "SELECT *, Grade As Name FROM qryFlowerTypesAndGrades WHERE TypeId = " + FlowerTypeId.ToString
        strSQL += " ORDER BY Grade "

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = strSQL

        Try
            ' Browse through the result set
            dr = cmd.ExecuteReader()
            While dr.Read()
                Dim objGrade As FlowerGrade = LoadFlowerGrade(dr)
                gradeList.Add(objGrade)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not (dr Is Nothing) Then
                If Not (dr.IsClosed) Then
                    dr.Close()
                End If
            End If

            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return gradeList

    End Function
    ''' <summary>
    ''' Reads every recipe property with no ORDER BY and maps each row inline instead of through a
    ''' loader.
    ''' </summary>
    Public Function GetFlowerRecipeProperties() As List(Of FlowerRecipeProperty)
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim strSQL As String
        Dim list As New List(Of FlowerRecipeProperty)

        strSQL = "SELECT * FROM tblFlowerRecipeProperties"

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = strSQL

        Try
            ' Browse through the result set
            dr = cmd.ExecuteReader()
            While dr.Read()
                Dim [property] As New FlowerRecipeProperty

                [property].Id = dr("FlowerRecipePropertyId")
                ' Name is read without a DBNull check, so a null Name makes CStr throw, and that
                ' error reaches the caller.
                [property].Name = CStr(dr("Name")).Trim
                ' The ordinals let IsDBNull test the two nullable columns. A null DataType or
                ' MaxLength leaves that property at its default value.
                Dim pos1 = dr.GetOrdinal("DataType")
                Dim pos2 = dr.GetOrdinal("MaxLength")
                If Not dr.IsDBNull(pos1) Then [property].DataType = CStr(dr("DataType")).Trim
                If Not dr.IsDBNull(pos2) Then [property].MaxLength = CInt(dr("MaxLength"))

                list.Add([property])

            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not (dr Is Nothing) Then
                If Not (dr.IsClosed) Then
                    dr.Close()
                End If
            End If

            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return list

    End Function
    ''' <summary>
    ''' Reads all condition types. Name and Code are trimmed, so fixed-width char columns come back
    ''' without trailing spaces.
    ''' </summary>
    Public Function GetProductComponentConditionTypes() As List(Of ProductComponentConditionType)
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim strSQL As String
        Dim list As New List(Of ProductComponentConditionType)

        strSQL = "SELECT * FROM tblProductComponentConditionTypes"

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = strSQL

        Try
            ' Browse through the result set
            dr = cmd.ExecuteReader()
            While dr.Read()
                Dim item As New ProductComponentConditionType

                item.Id = dr("ProductComponentConditionTypeId")
                item.Name = CStr(dr("Name")).Trim
                item.Code = CStr(dr("Code")).Trim

                list.Add(item)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not (dr Is Nothing) Then
                If Not (dr.IsClosed) Then
                    dr.Close()
                End If
            End If

            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return list

    End Function
    ''' <summary>
    ''' Returns only the grades shared by every flower type in the list, ordered by Name.
    ''' </summary>
    Public Function GetFlowerTypeGrades(ByVal FlowerTypesIds As String) As List(Of FlowerGrade)
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim strSQL As String
        Dim gradeList As New List(Of FlowerGrade)

        ' The ids are spliced into the SQL text, so the same character check as
        ' GetFlowerVarietiesByTypeIds applies.
        If FlowerTypesIds <> "" AndAlso Not FlowerTypesIds.All(Function(c) (c >= "0"c AndAlso c <= "9"c) OrElse c = ","c OrElse c = " "c OrElse c = "-"c) Then
            Throw New ArgumentException("Invalid flower type id list.", "FlowerTypesIds")
        End If

        strSQL = "SELECT *  FROM tblFlowerGrades WHERE GradeId IN ("
        strSQL += "SELECT GradeId "
        strSQL += "FROM qryFlowerTypesAndGrades "
        ' Drops the last character of the list, so callers must pass a trailing comma. For
        ' example, "3,7," becomes "3,7". An empty list reaches Substring with length -1 and
        ' throws.
        strSQL += "WHERE TypeId IN (" & FlowerTypesIds.Substring(0, FlowerTypesIds.Length - 1) & ") "
        strSQL += "GROUP BY GradeId "
        ' The trailing comma adds an empty element, hence the minus one. For "3,7,", Split gives
        ' {"3","7",""}, so 3 - 1 = 2, and only grades linked to both type 3 and type 7 satisfy the
        ' HAVING clause. A repeated id such as "3,3," asks for 2 distinct types and matches
        ' nothing.
        strSQL += "HAVING COUNT(DISTINCT TypeId) = " + (FlowerTypesIds.Split(",".ToCharArray).Count - 1).ToString + ") ORDER BY Name"
        Dim objGrade As FlowerGrade

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = strSQL

        Try
            ' Browse through the result set
            dr = cmd.ExecuteReader
            While dr.Read
                objGrade = LoadFlowerGrade(dr)

                gradeList.Add(objGrade)
            End While
        Catch ex As System.Exception
            Throw ex
        Finally
            If Not (dr Is Nothing) Then
                If Not (dr.IsClosed) Then
                    dr.Close()
                End If
            End If

            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return gradeList

    End Function
    ''' <summary>
    ''' Like GetFlowerGrades, with an extra filter on the view's Code column. Code is sent as a
    ''' parameter, and Nothing is sent as "".
    ''' </summary>
    Public Function GetExportableOrNationalFlowerGrades(ByVal FlowerTypeId As Integer, ByVal Code As String) As List(Of FlowerGrade)
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing
        Dim strSQL As String
        Dim gradeList As New List(Of FlowerGrade)

        strSQL = "SELECT *, Grade As Name FROM qryFlowerTypesAndGrades WHERE TypeId = " + FlowerTypeId.ToString + " AND Code = @Code"
        strSQL += " ORDER BY Grade "

        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = strSQL
        cmd.Parameters.AddWithValue("@Code", If(Code, ""))

        Try
            ' Browse through the result set
            dr = cmd.ExecuteReader()
            While dr.Read()
                Dim objGrade As FlowerGrade = LoadFlowerGrade(dr)
                gradeList.Add(objGrade)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not (dr Is Nothing) Then
                If Not (dr.IsClosed) Then
                    dr.Close()
                End If
            End If

            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return gradeList

    End Function
    ''' <summary>
    ''' Looks up an integration code in the dictionary table to get four ids, then builds the Flower
    ''' with GetFlower. Without CodeType, a row of any code type can match.
    ''' </summary>
    Public Function GetFlowerFromJalreRiaIntegrationCode(ByVal Code As String, Optional ByVal CodeType As StandardCodeType = Nothing) As Flower

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim readerString As SqlDataReader
        Dim typeId, gradeId, colorId, varietyId As Integer

        cn.Open()
        cmd.Connection = cn

        Try
            If CodeType Is Nothing Then
                cmd.CommandText = "SELECT * FROM tblJalreRiaFlowersDictionary WHERE Code = " + FormatSQLString(Code)
            Else
                cmd.CommandText = "SELECT * FROM tblJalreRiaFlowersDictionary WHERE Code = " + FormatSQLString(Code) + " AND CodeTypeId = " + CodeType.Id.ToString()
            End If

            readerString = cmd.ExecuteReader

            ' Only the first row is used. There is no ORDER BY, so when several rows share the
            ' code, the server decides which one wins.
            If readerString.Read() Then
                typeId = readerString("TypeId")
                gradeId = readerString("GradeId")
                colorId = readerString("ColorId")
                varietyId = readerString("VarietyId")

                ' GetFlower takes its ids in the order type, variety, grade, color, which differs
                ' from the order they are read above.
                GetFlowerFromJalreRiaIntegrationCode = GetFlower(typeId, varietyId, gradeId, colorId)
            Else
                GetFlowerFromJalreRiaIntegrationCode = Nothing
            End If
        Catch ex As Exception
            ' Any failure (connection, missing column, or GetFlower) returns Nothing, the same
            ' value as an unknown code.
            GetFlowerFromJalreRiaIntegrationCode = Nothing
        Finally
            If Not readerString Is Nothing Then
                If Not (readerString.IsClosed) Then
                    readerString.Close()
                    readerString.Dispose()
                End If
            End If
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds the product category code for a type/color/grade/variety id combination. It only
    ''' considers dictionary rows with codetypeid 4 whose Code also exists in tblProductCategories.
    ''' </summary>
    Public Function GetCode(ByVal Typeflower As String, ByVal Colorflower As String, ByVal Gradeflower As String, ByVal Varietyflower As String) As String

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim readerString As SqlDataReader

        cn.Open()
        cmd.Connection = cn

        Try

            Dim strSQl As String = "SELECT tblProductCategories.Code FROM tblJalreRiaFlowersDictionary INNER JOIN tblProductCategories ON tblJalreRiaFlowersDictionary.Code = tblProductCategories.Code"
            strSQl += " WHERE codetypeid = 4 And  TypeId = @TypeId And ColorId = @ColorId And GradeId = @GradeId And VarietyId = @VarietyId"
            ' The ids are bound as string parameters and left to the server to compare. A Nothing
            ' argument fails in ToString and falls into the Catch.
            cmd.Parameters.AddWithValue("@TypeId", Typeflower.ToString())
            cmd.Parameters.AddWithValue("@ColorId", Colorflower.ToString())
            cmd.Parameters.AddWithValue("@GradeId", Gradeflower.ToString())
            cmd.Parameters.AddWithValue("@VarietyId", Varietyflower.ToString())
            cmd.CommandText = strSQl
            readerString = cmd.ExecuteReader
            ' "" means no matching row, while Nothing below means an error occurred, so callers
            ' can tell the two apart.
            If readerString.Read() Then
                Return readerString("Code")
            Else
                Return ""
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            If Not readerString Is Nothing Then
                If Not (readerString.IsClosed) Then
                    readerString.Close()
                    readerString.Dispose()
                End If
            End If

            cn.Close()
            cn.Dispose()
            cmd.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Like GetFlowerFromJalreRiaIntegrationCode, but also filters on both generic flags and
    ''' copies Code onto the result.
    ''' </summary>
    Public Function GetGenericFlowerFromJalreRiaIntegrationCode(ByVal Code As String, ByVal IsGenericType As Boolean, ByVal IsGenericColor As Boolean, Optional ByVal CodeType As StandardCodeType = Nothing) As Flower
        ' Uses the qryJalreRiaFlowersDictionary view, because the generic-type and generic-color
        ' flags are filtered together with the code.
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim readerString As SqlDataReader
        Dim typeId, gradeId, colorId, varietyId As Integer
        Dim objFlower As Flower

        cn.Open()
        cmd.Connection = cn

        Try
            If CodeType Is Nothing Then
                cmd.CommandText = "Select * FROM qryJalreRiaFlowersDictionary WHERE Code = " + FormatSQLString(Code) + " And IsGenericType = " + FormatSQLString(IsGenericType) + " And IsGenericColor = " + FormatSQLString(IsGenericColor)
            Else
                cmd.CommandText = "Select * FROM qryJalreRiaFlowersDictionary WHERE Code = " + FormatSQLString(Code) + " And CodeTypeId = " + CodeType.Id.ToString() + " And IsGenericType = " + FormatSQLString(IsGenericType) + " And IsGenericColor = " + FormatSQLString(IsGenericColor)
            End If

            ' As in GetFlowerFromJalreRiaIntegrationCode, only the first matching row is read.
            readerString = cmd.ExecuteReader

            If readerString.Read() Then
                typeId = readerString("TypeId")
                gradeId = readerString("GradeId")
                colorId = readerString("ColorId")
                varietyId = readerString("VarietyId")

                objFlower = GetFlower(typeId, varietyId, gradeId, colorId)
                ' The input Code is stored on the result. If GetFlower returned Nothing, this line
                ' throws, and the Catch turns that into a Nothing result.
                objFlower.IntegrationCode = Code
                Return objFlower
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If Not readerString Is Nothing Then
                If Not (readerString.IsClosed) Then
                    readerString.Close()
                    readerString.Dispose()
                End If
            End If

            cn.Close()
            cn.Dispose()
            cmd.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Same lookup as GetFlowerFromJalreRiaIntegrationCode, but the code type is given as text
    ''' and sent as a parameter.
    ''' </summary>
    Public Function GetFlowerFromJalreRiaIntegrationCodeAndCodeTypeId(ByVal Code As String, ByVal CodeType As String) As Flower
        ' Differs from GetFlowerFromJalreRiaIntegrationCode only in taking the code type as text
        ' bound to @CodeTypeId.
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim readerString As SqlDataReader
        Dim typeId, gradeId, colorId, varietyId As Integer

        cn.Open()
        cmd.Connection = cn

        Try
            cmd.CommandText = "Select * FROM tblJalreRiaFlowersDictionary WHERE Code = " + FormatSQLString(Code) + " And CodeTypeId = @CodeTypeId"
            ' A Nothing code type is sent as "", leaving the comparison with CodeTypeId to the
            ' server.
            cmd.Parameters.AddWithValue("@CodeTypeId", If(CodeType, ""))
            readerString = cmd.ExecuteReader

            If readerString.Read() Then
                typeId = readerString("TypeId")
                gradeId = readerString("GradeId")
                colorId = readerString("ColorId")
                varietyId = readerString("VarietyId")

                GetFlowerFromJalreRiaIntegrationCodeAndCodeTypeId = GetFlower(typeId, varietyId, gradeId, colorId)
            Else
                GetFlowerFromJalreRiaIntegrationCodeAndCodeTypeId = Nothing
            End If
        Catch ex As Exception
            ' As in the other dictionary lookups, every exception is swallowed and reported as
            ' Nothing.
            GetFlowerFromJalreRiaIntegrationCodeAndCodeTypeId = Nothing
        Finally
            If Not readerString Is Nothing Then
                If Not (readerString.IsClosed) Then
                    readerString.Close()
                    readerString.Dispose()
                End If
            End If

            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Resolves four separate standard codes of one code type into ids and builds a Flower from
    ''' them. Unlike the dictionary lookups, a missing type, or a missing color and variety
    ''' together, raises an exception.
    ''' </summary>
    Public Function GetFlowerFromStandardCodes(ByVal CodeType As StandardCodeType, ByVal TypeCode As String, ByVal ColorCode As String, ByVal VarietyCode As String, ByVal GradeCode As String) As Flower
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        cn.Open()
        cmd.Connection = cn

        Try
            ' One command and one open connection serve all four scalar lookups. Only CommandText
            ' changes between them.
            cmd.CommandText = "Select FlowerTypeId FROM tblFlowerTypesCodes WHERE CodeTypeId = " + CodeType.Id.ToString + " And Code = " + FormatSQLString(TypeCode)
            ' The lookup results are nullable. A code with no matching row is expected to leave
            ' the id without a value, which the checks below rely on.
            Dim typeId As Integer? = TryParse(cmd.ExecuteScalar, System.TypeCode.Int32, True)

            cmd.CommandText = "Select FlowerColorId FROM tblFlowerColorsCodes WHERE CodeTypeId = " + CodeType.Id.ToString + " And Code = " + FormatSQLString(ColorCode)
            Dim colorId As Integer? = TryParse(cmd.ExecuteScalar, System.TypeCode.Int32, True)

            cmd.CommandText = "Select FlowerGradeId FROM tblFlowerGradesCodes WHERE CodeTypeId = " + CodeType.Id.ToString + " And Code = " + FormatSQLString(GradeCode)
            Dim gradeId As Integer? = TryParse(cmd.ExecuteScalar, System.TypeCode.Int32, True)

            cmd.CommandText = "Select FlowerId FROM tblFlowersCodes WHERE CodeTypeId = " + CodeType.Id.ToString + " And Code = " + FormatSQLString(VarietyCode)
            Dim varietyId As Integer? = TryParse(cmd.ExecuteScalar, System.TypeCode.Int32, True)

            ' The type is mandatory. Without it no Flower can be built.
            If Not typeId.HasValue Then
                Throw New Exception("Flower Type '" + TypeCode + "' was not found in Standard codes.")
            End If
            ' At least one of color and variety must resolve, because a missing color is filled in
            ' from the variety.
            If Not colorId.HasValue Then
                If Not varietyId.HasValue Then
                    Throw New Exception("Color'" + ColorCode + "' and Variety '" + VarietyCode + "' were not found in Standard codes.")
                End If
            End If
            ' For example, if the color is unknown but the variety resolves to 12, the color
            ' becomes that variety's PrimaryColorId.
            If Not colorId.HasValue And varietyId.HasValue Then
                Dim objVariety As ThinFlowerVariety = Me.GetThinFlowerVariety(varietyId.Value)
                If Not objVariety Is Nothing Then
                    colorId = objVariety.PrimaryColorId
                End If
            End If
            ' A missing grade or variety is passed to GetFlower as -1.
            If Not gradeId.HasValue Then
                gradeId = -1
            End If
            If Not varietyId.HasValue Then
                varietyId = -1
            End If

            ' If the color stayed unresolved because GetThinFlowerVariety returned Nothing,
            ' colorId.Value throws InvalidOperationException here, which is rethrown.
            Return GetFlower(typeId.Value, varietyId.Value, gradeId.Value, colorId.Value)
        Catch ex As Exception
            ' Errors go back to the caller rather than becoming Nothing, so unknown codes surface
            ' as exceptions with the messages above.
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
    End Function
End Class

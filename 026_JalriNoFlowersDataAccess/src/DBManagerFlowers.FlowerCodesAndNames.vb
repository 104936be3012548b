' Reads and formats flower catalogue data: it maps reader rows to FlowerCode objects, looks up
' per-standard codes for flower types, colors, grades and varieties, builds display names, and
' reads or toggles variety issue records. Most lookups come in two forms. One opens and closes its
' own connection from ConnString. The other reuses a caller-supplied SqlCommand, so several
' lookups can share one open connection and whatever transaction the caller attached.
' BuildFlowerCode only combines Code and Name values already set on a FlowerCode, so the code
' lookups must run before it. GetCodeTypeId turns a standard code and a code type code into the
' CodeTypeId the other queries filter on.
Imports JalriNo.Flowers.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess

Partial Public Class DBManagerFlowers
    Inherits DBManagerCommon
#Region "Load Functions"
    ''' <summary>
    ''' Maps one row holding eight columns (type, color, grade and variety, each as an id plus a
    ''' name) into a new FlowerCode with all four parts created. The Code properties of the parts
    ''' are left unset, and BuildFlowerCode reads those. The reader must already be positioned on a
    ''' row.
    ''' </summary>
    Protected Function LoadFlowerCode(ByVal DataReader As System.Data.IDataReader) As FlowerCode

        Dim obj As New FlowerCode
        'Type
        obj.Type = New FlowerTypeCode
        obj.Type.Id = Cast(DataReader("TypeId"), TypeCode.Int32, False)
        obj.Type.Name = Cast(DataReader("FlowerName"), TypeCode.String, False)
        'Color
        obj.Color = New FlowerColorCode
        obj.Color.Id = Cast(DataReader("ColorId"), TypeCode.Int32, False)
        obj.Color.Name = Cast(DataReader("ColorName"), TypeCode.String, False)
        'Grade
        obj.Grade = New FlowerGradeCode
        obj.Grade.Id = Cast(DataReader("GradeId"), TypeCode.Int32, False)
        obj.Grade.Name = Cast(DataReader("GradeName"), TypeCode.String, False)
        'Variety
        obj.Variety = New FlowerVarietyCode
        obj.Variety.Id = Cast(DataReader("VarietyId"), TypeCode.Int32, False)
        obj.Variety.Name = Cast(DataReader("VarietyName"), TypeCode.String, False)

        Return obj

    End Function
#End Region

#Region " GetFlowerTypeCode "
    ''' <summary>
    ''' Returns the trimmed code of a flower type under one code type, or Nothing when there is no
    ''' row, the value is DBNull, or the string is empty. A whitespace-only code is not turned into
    ''' Nothing: "  " passes the empty check and trims to "". The connection is opened and closed
    ''' inside this call.
    ''' </summary>
    Public Function GetFlowerTypeCode(ByVal FlowerTypeId As Integer, ByVal CodeType As StandardCodeType) As String

        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand
        cn.Open()

        cm.Connection = cn
        cm.CommandText = " SELECT Code FROM tblFlowerTypesCodes " + _
                            " WHERE FlowerTypeId = " + DBManagerCommon.FormatSQLString(FlowerTypeId) + _
                            " AND CodeTypeId = " + DBManagerCommon.FormatSQLString(CodeType.Id)

        Dim cod As Object
        Try
            cod = cm.ExecuteScalar()
            ' ExecuteScalar returns Nothing when no row matches, and String.IsNullOrEmpty treats
            ' that as empty, so a missing row and a DBNull both end as Nothing.
            If cod Is System.DBNull.Value OrElse String.IsNullOrEmpty(cod) Then cod = Nothing Else cod = CStr(cod).Trim
        Catch ex As Exception
            cod = Nothing
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cm.Dispose()

        End Try
        Return CStr(cod)
    End Function
    ''' <summary>
    ''' Same lookup as the overload above, run on the caller's command. CommandText is overwritten,
    ''' the command's connection must already be open, and it is neither closed nor disposed here,
    ''' so it stays usable for further lookups.
    ''' </summary>
    Public Function GetFlowerTypeCode(ByVal FlowerTypeId As Integer, ByVal CodeTypeId As Integer, ByVal Command As System.Data.SqlClient.SqlCommand) As String

        Dim Code As Object
        Dim CommandText As String = " SELECT Code FROM tblFlowerTypesCodes " + _
                            " WHERE FlowerTypeId = " + DBManagerCommon.FormatSQLString(FlowerTypeId) + _
                            " AND CodeTypeId = " + DBManagerCommon.FormatSQLString(CodeTypeId)

        Try
            Command.CommandText = CommandText
            Code = Command.ExecuteScalar()
            If Code Is System.DBNull.Value OrElse String.IsNullOrEmpty(Code) Then Code = Nothing Else Code = CStr(Code).Trim

        Catch ex As Exception
            Code = Nothing
            Throw ex
        End Try
        Return CStr(Code)

    End Function
#End Region

#Region "GetFlowerTypeAndColorName"
    ''' <summary>
    ''' Joins the type name and color name with a space, e.g. "Rose" and "Red" give "Rose Red". A
    ''' name equal to "-" is left out, so type "-" and color "Red" give " Red" with a leading space,
    ''' because the color is always prefixed by a space.
    ''' </summary>
    Public Function GetFlowerTypeAndColorName(ByVal FlowerTypeId As Integer, ByVal FlowerColorId As Integer) As String


        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand

        Dim flowerName As String = ""
        cn.Open()

        cm.Connection = cn
        Try
            Dim sql As String = " SELECT Name FROM tblFlowerTypes WHERE TypeId = " & FlowerTypeId.ToString
            cm.CommandText = sql
            ' If no type row exists, ExecuteScalar returns Nothing and ToString throws. The
            ' exception is rethrown to the caller after the connection is closed in Finally.
            Dim vType As String = cm.ExecuteScalar().ToString.Trim
            If vType <> "-" Then flowerName = vType

            sql = " SELECT Name FROM tblFlowerColors WHERE ColorId = " & FlowerColorId.ToString
            cm.CommandText = sql
            Dim vColor As String = cm.ExecuteScalar().ToString.Trim
            If vColor <> "-" Then
                flowerName = flowerName & " " & vColor
            End If

        Catch ex As Exception
            flowerName = ""
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cm.Dispose()

        End Try

        Return flowerName
    End Function

#End Region

#Region "GetFlowerTypeName"
    ''' <summary>
    ''' Return the FlowerTypeName for the input FlowerTypeId
    ''' </summary>
    ''' <param name="FlowerTypeId">Primary key of  Flower Type</param>
    ''' <returns>String</returns>
    Public Function GetFlowerTypeName(ByVal FlowerTypeId As Integer) As String


        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand

        cn.Open()

        cm.Connection = cn
        Try
            Dim sql As String = " SELECT Name FROM tblFlowerTypes WHERE TypeId = " & FlowerTypeId.ToString
            cm.CommandText = sql
            Return cm.ExecuteScalar().ToString.Trim

        Catch ex As Exception
            GetFlowerTypeName = String.Empty
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cm.Dispose()

        End Try

    End Function

#End Region

#Region "GetFlowerCompleteName"

    ''' <summary>
    ''' Builds "type grade color variety" from four separate queries on one connection, skipping any
    ''' part whose name is "-". Any failure, including a missing row that makes ToString throw, is
    ''' caught and the result is "" rather than an exception. The variety name comes from the
    ''' Variety column of tblFlowers keyed by FlowerId.
    ''' </summary>
    Public Function GetFlowerCompleteName(ByVal TypeId As Integer _
                                            , ByVal GradeId As Integer _
                                            , ByVal ColorId As Integer _
                                            , ByVal VarietyId As Integer) As String

        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand

        Dim flowerName As String = ""
        Dim sql As String
        Dim vFlowerType, vGrade, vColor, vVariety As String

        'conexion para buscar informacion auxiliar
        Dim conn As New SqlConnection(ConnString)
        Dim comm As New SqlCommand

        Try
            conn.Open()
            comm.Connection = conn
            comm.CommandType = CommandType.Text

            'tipo de flor
            sql = " SELECT Name FROM tblFlowerTypes WHERE TypeId = " & TypeId.ToString
            comm.CommandText = sql
            vFlowerType = comm.ExecuteScalar().ToString.Trim
            If vFlowerType <> "-" Then flowerName = vFlowerType

            'Grado
            sql = " SELECT Name FROM tblFlowerGrades WHERE GradeId = " & GradeId.ToString
            comm.CommandText = sql
            vGrade = comm.ExecuteScalar().ToString.Trim
            ' Each later part is added with a leading space. If the type is "-" and the grade is
            ' "A", the result starts " A".
            If vGrade <> "-" Then
                flowerName = flowerName & " " & vGrade
            End If

            'Color
            sql = " SELECT Name FROM tblFlowerColors WHERE ColorId = " & ColorId.ToString
            comm.CommandText = sql
            vColor = comm.ExecuteScalar().ToString.Trim
            If vColor <> "-" Then
                flowerName = flowerName & " " & vColor
            End If

            'Variedad
            sql = " SELECT Variety FROM tblFlowers WHERE FlowerId = " & VarietyId.ToString
            comm.CommandText = sql
            vVariety = comm.ExecuteScalar().ToString.Trim
            If vVariety <> "-" Then
                flowerName = flowerName & " " & vVariety
            End If

        Catch ex As Exception
            flowerName = ""
        Finally
            ' conn may never have opened if Open itself failed, so it is closed only when open,
            ' then disposed either way.
            If conn.State = ConnectionState.Open Then conn.Close()
            conn.Dispose()

        End Try

        Return flowerName

    End Function

#End Region

#Region " GetFlowerColorCode "
    ''' <summary>
    ''' Color counterpart of GetFlowerTypeCode. It reads tblFlowerColorsCodes and applies the same
    ''' DBNull, empty and trim rules, with its own connection.
    ''' </summary>
    Public Function GetFlowerColorCode(ByVal FlowerColorId As Integer, ByVal CodeType As StandardCodeType) As String

        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand
        cn.Open()

        cm.Connection = cn
        cm.CommandText = " SELECT Code FROM tblFlowerColorsCodes " + _
                            " WHERE FlowerColorId = " + DBManagerCommon.FormatSQLString(FlowerColorId) + _
                            " AND CodeTypeId = " + DBManagerCommon.FormatSQLString(CodeType.Id)

        Dim cod As Object
        Try
            cod = cm.ExecuteScalar()
            If cod Is System.DBNull.Value OrElse String.IsNullOrEmpty(cod) Then cod = Nothing Else cod = CStr(cod).Trim
        Catch ex As Exception
            cod = Nothing
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cm.Dispose()

        End Try
        Return CStr(cod)

    End Function
    ''' <summary>
    ''' Color code lookup on the caller's open command. CommandText is set before Try, and the
    ''' command is left open for reuse.
    ''' </summary>
    Public Function GetFlowerColorCode(ByVal FlowerColorId As Integer, ByVal CodeTypeId As Integer, ByVal Command As System.Data.SqlClient.SqlCommand) As String

        Command.CommandText = " SELECT Code FROM tblFlowerColorsCodes " + _
                        " WHERE FlowerColorId = " + DBManagerCommon.FormatSQLString(FlowerColorId) + _
                        " AND CodeTypeId = " + DBManagerCommon.FormatSQLString(CodeTypeId)

        Dim Code As Object
        Try
            Code = Command.ExecuteScalar()
            If Code Is System.DBNull.Value OrElse String.IsNullOrEmpty(Code) Then Code = Nothing Else Code = CStr(Code).Trim

        Catch ex As Exception
            Code = Nothing
            Throw ex
        End Try
        Return CStr(Code)

    End Function
#End Region

#Region " GetFlowerGradeCode "
    ''' <summary>
    ''' Grade counterpart of GetFlowerTypeCode. It reads tblFlowerGradesCodes and applies the same
    ''' Nothing-or-trimmed result rules.
    ''' </summary>
    Public Function GetFlowerGradeCode(ByVal FlowerGradeId As Integer, ByVal CodeType As StandardCodeType) As String

        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand
        cn.Open()

        cm.Connection = cn
        cm.CommandText = " SELECT Code FROM tblFlowerGradesCodes " + _
                            " WHERE FlowerGradeId = " + DBManagerCommon.FormatSQLString(FlowerGradeId) + _
                            " AND CodeTypeId = " + DBManagerCommon.FormatSQLString(CodeType.Id)

        Dim cod As Object
        Try
            cod = cm.ExecuteScalar()
            If cod Is System.DBNull.Value OrElse String.IsNullOrEmpty(cod) Then cod = Nothing Else cod = CStr(cod).Trim
        Catch ex As Exception
            cod = Nothing
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cm.Dispose()

        End Try
        Return CStr(cod)
    End Function
    ''' <summary>
    ''' Grade code lookup on the caller's command. It uses the same rules as the self-contained
    ''' overload but leaves the connection open.
    ''' </summary>
    Public Function GetFlowerGradeCode(ByVal FlowerGradeId As Integer, ByVal CodeTypeId As Integer, ByVal Command As System.Data.SqlClient.SqlCommand) As String

        Command.CommandText = " SELECT Code FROM tblFlowerGradesCodes " + _
                            " WHERE FlowerGradeId = " + DBManagerCommon.FormatSQLString(FlowerGradeId) + _
                            " AND CodeTypeId = " + DBManagerCommon.FormatSQLString(CodeTypeId)

        Dim Code As Object
        Try
            Code = Command.ExecuteScalar()
            If Code Is System.DBNull.Value OrElse String.IsNullOrEmpty(Code) Then Code = Nothing Else Code = CStr(Code).Trim

        Catch ex As Exception
            Code = Nothing
            Throw ex
        End Try
        Return CStr(Code)

    End Function
#End Region

#Region " GetFlowerCode "
    ''' <summary>
    ''' Variety code lookup. The variety id is matched against FlowerId in tblFlowersCodes, and the
    ''' result is Nothing or the trimmed code.
    ''' </summary>
    Public Function GetFlowerCode(ByVal FlowerVarietyId As Integer, ByVal CodeType As StandardCodeType) As String

        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand
        cn.Open()

        cm.Connection = cn
        cm.CommandText = " SELECT Code FROM tblFlowersCodes " + _
                            " WHERE FlowerId = " + DBManagerCommon.FormatSQLString(FlowerVarietyId) + _
                            " AND CodeTypeId = " + DBManagerCommon.FormatSQLString(CodeType.Id)

        Dim cod As Object
        Try
            cod = cm.ExecuteScalar()
            If cod Is System.DBNull.Value OrElse String.IsNullOrEmpty(cod) Then cod = Nothing Else cod = CStr(cod).Trim
        Catch ex As Exception
            cod = Nothing
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cm.Dispose()

        End Try
        Return CStr(cod)
    End Function
    ''' <summary>
    ''' Variety code lookup on the caller's command, with the same result rules. The caller keeps
    ''' ownership of the command and its connection.
    ''' </summary>
    Public Function GetFlowerCode(ByVal FlowerVarietyId As Integer, ByVal CodeTypeId As Integer, ByVal Command As System.Data.SqlClient.SqlCommand) As String

        Command.CommandText = " SELECT Code FROM tblFlowersCodes " + _
                            " WHERE FlowerId = " + DBManagerCommon.FormatSQLString(FlowerVarietyId) + _
                            " AND CodeTypeId = " + DBManagerCommon.FormatSQLString(CodeTypeId)

        Dim Code As Object
        Try
            Code = Command.ExecuteScalar()
            If Code Is System.DBNull.Value OrElse String.IsNullOrEmpty(Code) Then Code = Nothing Else Code = CStr(Code).Trim

        Catch ex As Exception
            Code = Nothing
            Throw ex
        End Try
        Return CStr(Code)

    End Function
#End Region

#Region " 'standard codes "
    ''' <summary>
    ''' Writes Code and Name back into the passed object and does nothing when it is Nothing. The
    ''' code concatenates type, grade, then variety, and falls back to color only when the variety
    ''' code is missing. For example, type "RO", grade "A", no variety code and color "RD" give
    ''' "ROARD". When a variety code exists, the color code is never included.
    ''' </summary>
    Public Sub BuildFlowerCode(ByRef FlowerCode As FlowerCode)

        Dim sCode As String = "", sName As String = ""
        Dim vValue As String = ""

        If Not FlowerCode Is Nothing Then

            If Not FlowerCode.Type Is Nothing AndAlso Not FlowerCode.Type.Code Is Nothing Then
                sCode = sCode & FlowerCode.Type.Code.Trim
            End If

            If Not FlowerCode.Grade Is Nothing AndAlso Not FlowerCode.Grade.Code Is Nothing Then
                sCode = sCode & FlowerCode.Grade.Code.Trim
            End If

            If Not FlowerCode.Variety Is Nothing AndAlso Not FlowerCode.Variety.Code Is Nothing Then
                sCode = sCode & FlowerCode.Variety.Code.Trim
            Else
                If Not FlowerCode.Color Is Nothing AndAlso Not FlowerCode.Color.Code Is Nothing Then
                    sCode = sCode & FlowerCode.Color.Code.Trim
                End If

            End If 'End If Not FlowerCode.Variety Is Nothing AndAlso Not FlowerCode.Variety.Code Is Nothing Then

            ' Each name part is appended with a trailing space, and every "-" is removed,
            ' including inner ones ("Hot-Pink" becomes "HotPink"). A missing part or Nothing name
            ' throws NullReferenceException, which is swallowed so the part is simply skipped.
            Try : sName = sName & FlowerCode.Type.Name.Trim.Replace("-", "") & " " : Catch ex As Exception : End Try
            Try : sName = sName & FlowerCode.Grade.Name.Trim.Replace("-", "") & " " : Catch ex As Exception : End Try
            Try : sName = sName & FlowerCode.Color.Name.Trim.Replace("-", "") & " " : Catch ex As Exception : End Try
            Try : sName = sName & FlowerCode.Variety.Name.Trim.Replace("-", "") & " " : Catch ex As Exception : End Try

            ' Trim removes only outer spaces. Type "Rose", grade "-", color "Red" gives "Rose " +
            ' " " + "Red ", which becomes "Rose  Red" with a double space inside.
            FlowerCode.Code = sCode.Trim
            FlowerCode.Name = sName.Trim

        End If 'End If Not FlowerCode Is Nothing

    End Sub
#End Region

#Region "Flower Variety Issues"

    ''' <summary>
    ''' Returns rows from qryFlowerVarietyIssues, filtered by whichever of the two nullable
    ''' arguments has a value. With both set the result is "WHERE IsActive = … AND FlowerVarietyId =
    ''' …", and with neither, all rows are returned.
    ''' </summary>
    Public Function GetFlowerVarietyIssuesDataTable(ByVal FlowerVarietyId As Nullable(Of Integer), ByVal IsActive As Nullable(Of Boolean) _
                                            , ByVal SortBy As String, ByVal SortMode As String) As DataTable


        Dim sql As String = ""
        Dim conditions As String = ""


        sql = "  SELECT * FROM dbo.qryFlowerVarietyIssues "

        If IsActive.HasValue Then
            conditions += " WHERE IsActive = " + DBManagerCommon.FormatSQLString(IsActive)
        End If

        If FlowerVarietyId.HasValue Then
            ' The first condition added opens the WHERE clause and any later one is joined with
            ' AND, so the order of the two checks does not matter.
            If conditions = "" Then
                conditions += " WHERE "
            Else
                conditions += " AND "
            End If
            conditions += " FlowerVarietyId = " + DBManagerCommon.FormatSQLString(FlowerVarietyId)
        End If

        ' The sort mode is checked before SortClause sees it, so an unrecognized mode throws
        ' ArgumentException here and no query runs.
        sql += conditions + SortClause(SortBy, SortDirectionKeyword(SortMode))

        Return GetDataTable(sql)

    End Function

    ''' <summary>
    ''' Normalizes the sort direction. Nothing or blank gives "", and "asc"/"desc" in any case give
    ''' "ASC"/"DESC". Any other text throws, naming the parameter "SortMode".
    ''' </summary>
    Private Shared Function SortDirectionKeyword(ByVal mode As String) As String
        Dim m As String = If(mode, "").Trim()
        If m = "" Then Return ""
        If String.Equals(m, "ASC", StringComparison.OrdinalIgnoreCase) Then Return "ASC"
        If String.Equals(m, "DESC", StringComparison.OrdinalIgnoreCase) Then Return "DESC"
        Throw New ArgumentException("Invalid sort mode.", "SortMode")
    End Function

    ''' <summary>
    ''' Sets IsActive to 1 for one issue. An id that matches no row changes nothing and raises no
    ''' error, because the affected-row count is not checked.
    ''' </summary>
    Public Sub ActivateFlowerVarietyIssue(ByVal FlowerVarietyIssueId As Integer)
        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        conn.Open()


        Try
            cmd.Connection = conn

            cmd.CommandText = " UPDATE dbo.TBLFlowerVarietyIssues SET IsActive = 1 " + _
                                " WHERE FlowerVarietyIssueId = " + DBManagerCommon.FormatSQLString(FlowerVarietyIssueId)
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Mirror of ActivateFlowerVarietyIssue, setting IsActive to 0. It follows the same open,
    ''' execute and close pattern and ignores the affected-row count.
    ''' </summary>
    Public Sub InactivateFlowerVarietyIssue(ByVal FlowerVarietyIssueId As Integer)
        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        conn.Open()


        Try
            cmd.Connection = conn

            cmd.CommandText = " UPDATE dbo.TBLFlowerVarietyIssues SET IsActive = 0 " + _
                                " WHERE FlowerVarietyIssueId = " + DBManagerCommon.FormatSQLString(FlowerVarietyIssueId)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

    End Sub

#End Region

    'gets the codetypeid by standard and its code
    Public Function GetCodeTypeId(ByVal standardCode As String, ByVal standardTypeCode As String) As Nullable(Of Integer)
        ' Resolves a CodeTypeId by joining standards to their code types. Nothing inputs become
        ' "", and embedded single quotes are doubled so each value stays inside its quoted
        ' literal, e.g. O'Neil becomes 'O''Neil'.
        Dim sql As String
        sql = "  SELECT CodeTypeId "
        sql += " FROM tblStandards INNER JOIN tblCodeTypes ON"
        sql += " tblStandards.StandardId = tblCodeTypes.StandardId "
        sql += " WHERE tblStandards.Code='" + If(standardCode, "").Replace("'", "''") + "' AND "
        sql += " tblCodeTypes.Code='" + If(standardTypeCode, "").Replace("'", "''") + "'"

        Try
            Return Me.GetScalar(sql)

        Catch ex As Exception
            ' Only the message survives. The new Exception carries neither the original type nor
            ' an inner exception.
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Same lookup on the caller's command. The Integer return differs from the Nullable overload:
    ''' when no row matches, ExecuteScalar returns Nothing, which converts to 0 instead of a missing
    ''' value.
    ''' </summary>
    Public Function GetCodeTypeId(ByVal standardCode As String, ByVal standardTypeCode As String, Command As SqlCommand) As Integer

        Dim sql As String
        sql = "  SELECT CodeTypeId "
        sql += " FROM tblStandards INNER JOIN tblCodeTypes ON"
        sql += " tblStandards.StandardId = tblCodeTypes.StandardId "
        sql += " WHERE tblStandards.Code='" + If(standardCode, "").Replace("'", "''") + "' AND "
        sql += " tblCodeTypes.Code='" + If(standardTypeCode, "").Replace("'", "''") + "'"

        Try
            Command.CommandText = sql
            Dim CodeTypeId As Integer = Command.ExecuteScalar()
            Return CodeTypeId
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists every flower type code under one code type. The join adds the Active column from
    ''' tblFlowerTypes, so a type id with no matching type row is dropped from the result.
    ''' </summary>
    Public Function GetDtFlowerTypesCodes(ByVal CodeTypeId As Long) As DataTable

        Dim sql As String

        sql = "  SELECT tblFlowerTypesCodes.*,active FROM tblFlowerTypesCodes INNER JOIN tblFlowerTypes ON tblFlowerTypesCodes.FlowerTypeId = tblFlowerTypes.Typeid "
        sql += " WHERE CodeTypeId=" + CodeTypeId.ToString()

        Try
            Return Me.GetDataTable(sql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Lists every color code row for one code type. There is no join, so no active flag is
    ''' returned, unlike the type and variety lists.
    ''' </summary>
    Public Function GetDtFlowerColorCodes(ByVal CodeTypeId As Long) As DataTable

        Dim sql As String

        sql = "  SELECT * FROM tblFlowerColorsCodes "
        sql += " WHERE CodeTypeId=" + CodeTypeId.ToString()

        Try
            Return Me.GetDataTable(sql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Lists grade codes for one code type from tblFlowerGradesCodes. Despite the method name, the
    ''' rows come from the grades code table.
    ''' </summary>
    Public Function GetDtFlowerQualityCodes(ByVal CodeTypeId As Long) As DataTable

        Dim sql As String

        sql = "  SELECT * FROM tblFlowerGradesCodes "
        sql += " WHERE CodeTypeId=" + CodeTypeId.ToString()

        Try
            Return Me.GetDataTable(sql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Lists variety codes for one code type. The join to tblFlowers adds each variety's
    ''' PrimaryColorId and Active flag, and codes without a matching flower row are excluded.
    ''' </summary>
    Public Function GetDtFlowerCodes(ByVal CodeTypeId As Long) As DataTable

        Dim sql As String

        sql = "  SELECT tblFlowersCodes.*,tblFlowers.PrimaryColorId,Active FROM tblFlowersCodes INNER JOIN tblflowers ON tblFLowersCodes.FlowerId = tblflowers.FlowerId "
        sql += " WHERE CodeTypeId=" + CodeTypeId.ToString()

        Try
            Return Me.GetDataTable(sql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class

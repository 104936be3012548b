' Serves the flower dictionary that ties each combination of type, grade, colour and variety ids
' to a flower code and a colour code. One read returns a sorted DataTable built from two views
' joined by UNION, one returns a single DataRow looked up by code, and the others return one code
' string for an id combination. The save method inserts or updates a combination only after
' checking that no other combination already uses the same pair of codes, and the delete method
' removes a combination. The save, delete and single-code lookups open and close their own
' connection from ConnString, except for the GetJalreRiaFlowerCode overload that runs on a command
' the caller supplies.
Imports JalriNo.Common.DataAccess
''' <summary>
''' Reads and maintains tblJalreRiaFlowersDictionary, which maps type, grade, colour and variety ids
''' to a flower code and a colour code.
''' </summary>
Public Class DBManagerJalreRia
    Inherits DBManagerCommon

    Public Sub New(ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

    ''' <summary>
    ''' Whitelist of the columns the dictionary query may be sorted by.
    ''' BuildFlowersDictionaryOrderBy only emits names taken from this array, in the array's
    ''' spelling.
    ''' </summary>
    Private Shared ReadOnly FlowersDictionarySortColumns As String() = {"FlowerName", "ColorName", "VarietyName", "GradeName", "VarietyId", "TypeId", "ColorId", "GradeId"}

    ''' <summary>
    ''' Turns a comma-separated column list and a direction into the body of an ORDER BY. Each part
    ''' is trimmed, matched case-insensitively against the whitelist and written in the whitelist's
    ''' spelling. For SortBy "flowername, colorid" and SortMode "desc" the result is "FlowerName,
    ''' ColorId DESC". SQL applies DESC only to ColorId, so FlowerName still sorts ascending.
    ''' </summary>
    Private Shared Function BuildFlowersDictionaryOrderBy(SortBy As String, SortMode As String) As String
        Dim columns As New System.Collections.Generic.List(Of String)
        ' A Nothing or empty SortBy splits into one empty part, which matches no column and
        ' throws. Callers must therefore name at least one column, and an empty entry such as a
        ' trailing comma also throws.
        For Each part As String In If(SortBy, "").Split(","c)
            Dim name As String = part.Trim
            Dim column As String = Array.Find(FlowersDictionarySortColumns, Function(c) String.Equals(c, name, StringComparison.OrdinalIgnoreCase))
            If column Is Nothing Then
                Throw New ArgumentException("Invalid sort column.", "SortBy")
            End If
            columns.Add(column)
        Next
        ' The mode is compared in upper case, so "asc" and "Desc" are accepted. A blank mode
        ' leaves only a trailing space and the default ascending order, and anything else throws.
        Dim mode As String = If(SortMode, "").Trim.ToUpperInvariant
        If mode <> "" AndAlso mode <> "ASC" AndAlso mode <> "DESC" Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If
        Return String.Join(", ", columns) + " " + mode
    End Function

    ''' <summary>
    ''' Each filter argument that is not Nothing narrows the result. The first one adds WHERE and
    ''' later ones add AND, so TypeId 3 with GradeId 5 gives " WHERE TypeId = 3 AND  GradeId = 5".
    ''' Every filter goes through Integer.Parse, so a value that is not an integer throws before any
    ''' query runs.
    ''' </summary>
    Public Function GetJalreRiaFlowersDictionary(TypeId As Object, ColorId As Object, GradeId As Object, VarietyId As Object, SortBy As String, SortMode As String) As DataTable

        Dim sqlQuery As String = ""
        Dim WhereClause As String = ""

        If TypeId IsNot Nothing Then
            WhereClause = WhereClause + " WHERE TypeId = " + Integer.Parse(TypeId).ToString
        End If
        If ColorId IsNot Nothing Then
            If String.IsNullOrEmpty(WhereClause) Then
                WhereClause += " WHERE "
            Else
                WhereClause += " AND "
            End If
            WhereClause = WhereClause + " ColorId = " + Integer.Parse(ColorId).ToString
        End If
        If GradeId IsNot Nothing Then
            If String.IsNullOrEmpty(WhereClause) Then
                WhereClause += " WHERE "
            Else
                WhereClause += " AND "
            End If
            WhereClause = WhereClause + " GradeId = " + Integer.Parse(GradeId).ToString
        End If
        If VarietyId IsNot Nothing Then
            If String.IsNullOrEmpty(WhereClause) Then
                WhereClause += " WHERE "
            Else
                WhereClause += " AND "
            End If
            WhereClause = WhereClause + " VarietyId = " + Integer.Parse(VarietyId).ToString
        End If

        ' Both views get the same WHERE clause. UNION drops rows that appear in both, and the
        ' ORDER BY sorts the combined result.
        sqlQuery = " SELECT FlowerName, ColorName, VarietyName, GradeName, VarietyId, " +
                   "        TypeId, ColorId, VarietyId, GradeId " +
                   " FROM qryFlowersCombination " + WhereClause + " UNION " +
                   " SELECT FlowerName, ColorName, VarietyName, GradeName, VarietyId, " +
                   "        TypeId, ColorId, VarietyId, GradeId " +
                   " FROM qryFlowerTypesAndColorsAndGrades " + WhereClause +
                   " ORDER BY " + BuildFlowersDictionaryOrderBy(SortBy, SortMode)

        Return GetDataTable(sqlQuery, 900)

    End Function

    ''' <summary>
    ''' Creates or updates the codes for one id combination. It first counts the rows with these
    ''' four ids: exactly one means update, and any other count means insert. Before either write it
    ''' counts the rows that already hold the new code pair and throws "already exists" when that
    ''' pair belongs to another combination. If the pair is free but both codes are empty, nothing
    ''' is written and no error is raised.
    ''' </summary>
    Public Sub SaveJalreRiaFlowersDictionary(TypeId As Integer,
                                           GradeId As Integer,
                                           ColorId As Integer,
                                           VarietyId As Integer,
                                           FlowerCode As String,
                                           ColorCode As String)

        Dim sqlConn As New SqlClient.SqlConnection(ConnString)
        Dim sqlCmd As New SqlClient.SqlCommand

        Dim SQL As String

        sqlConn.Open()


        Try

            sqlCmd.Connection = sqlConn
            sqlCmd.CommandType = CommandType.Text

            sqlCmd.CommandText = " SELECT COUNT(*) FROM [dbo].[tblJalreRiaFlowersDictionary] " +
                                 " WHERE TypeId = " + TypeId.ToString + " AND " +
                                 "       GradeId = " + GradeId.ToString + " AND " +
                                 "       ColorId = " + ColorId.ToString + " AND " +
                                 "       VarietyId = " + VarietyId.ToString

            ' Exactly one existing row for the ids takes the update path. Zero rows, or more than
            ' one, fall through to the insert path below.
            If sqlCmd.ExecuteScalar = 1 Then

                sqlCmd.CommandText = " SELECT COUNT(*) FROM [dbo].[tblJalreRiaFlowersDictionary] " +
                                     " WHERE FlowerCode = " + FormatSQLString(FlowerCode) + " AND " +
                                     "       ColorCode = " + FormatSQLString(ColorCode)

                If sqlCmd.ExecuteScalar = 0 Then
                    ' A string compared with Nothing treats Nothing as empty, so the update runs
                    ' when at least one of the two codes is non-empty.
                    If FlowerCode <> Nothing Or ColorCode <> Nothing Then
                        SQL = " UPDATE [dbo].[tblJalreRiaFlowersDictionary] SET"
                        SQL += " FlowerCode = " + FormatSQLString(FlowerCode) + ","
                        SQL += " ColorCode = " + FormatSQLString(ColorCode) + ""

                        SQL = SQL + " WHERE TypeId = " + TypeId.ToString + " AND "
                        SQL = SQL + "       GradeId = " + GradeId.ToString + " AND "
                        SQL = SQL + "       ColorId = " + ColorId.ToString + " AND "
                        SQL = SQL + "       VarietyId = " + VarietyId.ToString

                        sqlCmd.CommandText = SQL
                        sqlCmd.ExecuteNonQuery()
                    End If
                Else
                    ' CommandText still holds the code-pair count, so this line runs that count
                    ' again. Exactly one row using the pair may be this same combination, which is
                    ' checked next, while two or more rows using the pair end in the bare "Error:"
                    ' exception.
                    If sqlCmd.ExecuteScalar = 1 Then

                        sqlCmd.CommandText = " SELECT FlowerCode FROM [dbo].[tblJalreRiaFlowersDictionary] " +
                                             " WHERE TypeId = " + TypeId.ToString + " AND " +
                                             "       GradeId = " + GradeId.ToString + " AND " +
                                             "       ColorId = " + ColorId.ToString + " AND " +
                                             "       VarietyId = " + VarietyId.ToString
                        ' Convert.ToString turns a NULL column into an empty string, so in the
                        ' check below a NULL stored code compares equal to an empty or Nothing
                        ' argument.
                        Dim actualFlowerCode As String = Convert.ToString(sqlCmd.ExecuteScalar)
                        sqlCmd.CommandText = " SELECT ColorCode FROM [dbo].[tblJalreRiaFlowersDictionary] " +
                                             " WHERE TypeId = " + TypeId.ToString + " AND " +
                                             "       GradeId = " + GradeId.ToString + " AND " +
                                             "       ColorId = " + ColorId.ToString + " AND " +
                                             "       VarietyId = " + VarietyId.ToString
                        Dim actualColorCode As String = Convert.ToString(sqlCmd.ExecuteScalar)

                        ' When both stored codes already equal the new ones, the single row
                        ' holding the pair is this combination, so rewriting it cannot create a
                        ' duplicate. Otherwise another combination owns the pair.
                        If actualFlowerCode = FlowerCode And actualColorCode = ColorCode Then
                            SQL = " UPDATE [dbo].[tblJalreRiaFlowersDictionary] SET"
                            SQL += " FlowerCode = " + FormatSQLString(FlowerCode) + ","
                            SQL += " ColorCode = " + FormatSQLString(ColorCode) + ""

                            SQL = SQL + " WHERE TypeId = " + TypeId.ToString + " AND "
                            SQL = SQL + "       GradeId = " + GradeId.ToString + " AND "
                            SQL = SQL + "       ColorId = " + ColorId.ToString + " AND "
                            SQL = SQL + "       VarietyId = " + VarietyId.ToString

                            sqlCmd.CommandText = SQL
                            sqlCmd.ExecuteNonQuery()
                        Else
                            Throw New Exception("Error: '" + FlowerCode + ColorCode + "' already exists.")
                        End If

                    Else
                        Throw New Exception("Error:")
                    End If
                End If

            Else

                ' On the insert path, the new combination is written only if no row already uses
                ' the code pair, and nothing is inserted when both codes are empty.
                sqlCmd.CommandText = " SELECT COUNT(*) FROM [dbo].[tblJalreRiaFlowersDictionary] " +
                                     " WHERE FlowerCode = " + FormatSQLString(FlowerCode) + " AND " +
                                     "       ColorCode = " + FormatSQLString(ColorCode)

                If sqlCmd.ExecuteScalar = 0 Then
                    If FlowerCode <> Nothing Or ColorCode <> Nothing Then
                        SQL = " INSERT INTO [dbo].[tblJalreRiaFlowersDictionary] "
                        SQL += "(TypeId, GradeId, ColorId, VarietyId, FlowerCode, ColorCode) VALUES ( "

                        SQL = SQL + TypeId.ToString + ","
                        SQL = SQL + GradeId.ToString + ","
                        SQL = SQL + ColorId.ToString + ","
                        SQL = SQL + VarietyId.ToString + ","

                        SQL += FormatSQLString(FlowerCode) + ","
                        SQL += FormatSQLString(ColorCode) + ")"

                        sqlCmd.CommandText = SQL
                        sqlCmd.ExecuteNonQuery()
                    End If
                Else
                    Throw New Exception("Error: '" + FlowerCode + ColorCode + "' already exists.")
                End If

            End If


        Catch ex As Exception
            Throw ex
        Finally

            sqlConn.Close()
            sqlCmd.Dispose()
            sqlConn.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Removes every row that carries all four ids. When none match, the DELETE affects no rows and
    ''' no error is raised.
    ''' </summary>
    Public Sub DeleteJalreRiaFlowersDictionary(TypeId As Integer,
                                       GradeId As Integer,
                                       ColorId As Integer,
                                       VarietyId As Integer)

        Dim sqlConn As New SqlClient.SqlConnection(ConnString)
        Dim sqlCmd As New SqlClient.SqlCommand

        Dim SQL As String

        sqlConn.Open()

        Try

            sqlCmd.Connection = sqlConn
            sqlCmd.CommandType = CommandType.Text

            SQL = "  DELETE FROM [dbo].[tblJalreRiaFlowersDictionary] "
            SQL = SQL + " WHERE TypeId = " + TypeId.ToString + " AND "
            SQL = SQL + "       GradeId = " + GradeId.ToString + " AND "
            SQL = SQL + "       ColorId = " + ColorId.ToString + " AND "
            SQL = SQL + "       VarietyId = " + VarietyId.ToString

            sqlCmd.CommandText = SQL

            sqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally

            sqlConn.Close()
            sqlCmd.Dispose()
            sqlConn.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Returns the first two characters of the colour code for the combination, counting only
    ''' dictionary rows whose code type is 'COMM'. For example, a stored "RDX1" comes back as "RD".
    ''' With no matching row ExecuteScalar yields Nothing, and that Nothing is returned. Any error,
    ''' including a failed open, is swallowed and gives an empty string.
    ''' </summary>
    Public Function GetJalreRiaFlowersColorCode(TypeId As Integer,
                                              GradeId As Integer,
                                              ColorId As Integer,
                                              VarietyId As Integer) As String

        Dim sqlConn As New SqlClient.SqlConnection(ConnString)
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim result As String

        Try

            sqlConn.Open()
            sqlCmd.Connection = sqlConn

            sqlCmd.CommandText = "   SELECT SUBSTRING(ColorCode,1,2) ColorCode 
                        FROM tblJalreRiaFlowersDictionary DC
                        INNER JOIN tblcodetypes ON tblcodetypes.CodeTypeId = DC.CodeTypeId
                        AND tblcodetypes.Code = 'COMM' 
                        WHERE DC.TypeId = " + TypeId.ToString + "  AND " +
                                 "DC.GradeId = " + GradeId.ToString + " AND " +
                                 "DC.ColorId = " + ColorId.ToString + " AND " +
                                 "DC.VarietyId = " + VarietyId.ToString

            result = sqlCmd.ExecuteScalar

        Catch ex As Exception
            result = ""

        Finally

            sqlConn.Close()
            sqlCmd.Dispose()
            sqlConn.Dispose()

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Same lookup as above for the full FlowerCode, without the code-type join. It returns Nothing
    ''' when no row matches and an empty string on any error.
    ''' </summary>
    Public Function GetJalreRiaFlowersFlowerCode(TypeId As Integer,
                                              GradeId As Integer,
                                              ColorId As Integer,
                                              VarietyId As Integer) As String

        Dim sqlConn As New SqlClient.SqlConnection(ConnString)
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim result As String

        Try

            sqlConn.Open()
            sqlCmd.Connection = sqlConn

            sqlCmd.CommandText = "  SELECT FlowerCode FROM tblJalreRiaFlowersDictionary " +
                           "WHERE TypeId = " + TypeId.ToString + "  AND " +
                           "GradeId = " + GradeId.ToString + " AND " +
                           "ColorId = " + ColorId.ToString + " AND " +
                           "VarietyId = " + VarietyId.ToString

            result = sqlCmd.ExecuteScalar

        Catch ex As Exception
            result = ""

        Finally

            sqlConn.Close()
            sqlCmd.Dispose()
            sqlConn.Dispose()

        End Try

        Return result

    End Function


    ''' <summary>
    ''' Finds the dictionary view row whose Code equals the trimmed argument. It returns Nothing for
    ''' no match and the row for one match, and throws for two or more, so callers can rely on a
    ''' code naming one row. FlowerCode must not be Nothing, since it is trimmed before use.
    ''' </summary>
    Public Function GetJalreRiaFlowerDictionary(FlowerCode As String) As DataRow

        Dim sqlQuery = "SELECT * FROM qryJalreRiaFlowersDictionary WHERE Code = " + FormatSQLString(FlowerCode.Trim)
        Dim dtResult = GetDataTable(sqlQuery)

        If dtResult.Rows.Count = 0 Then
            Return Nothing
        ElseIf dtResult.Rows.Count = 1 Then
            Return dtResult.Rows(0)
        Else
            Throw New Exception("Error: Gr. Chia Flowers Dictionary has more than one flower code. '" + FlowerCode.Trim + "'")
        End If

    End Function

    ''' <summary>
    ''' Runs on the caller's command, so it uses whatever connection and transaction the caller set
    ''' up and never opens or closes anything. The caller must already have an open connection. The
    ''' command's CommandText is overwritten and left holding this query. A variety without a value
    ''' is looked up as VarietyId -1, and any error yields an empty string.
    ''' </summary>
    Public Function GetJalreRiaFlowerCode(FlowerTypeId As Integer,
                                        FlowerGradeId As Integer,
                                        FlowerColorId As Integer,
                                        FlowerVarietyId As Integer?,
                                        ByRef Command As SqlClient.SqlCommand) As String

        Dim SQL As String
        Dim result As String

        SQL = SQL + " SELECT Code FROM qryJalreRiaFlowersDictionary "
        SQL = SQL + " WHERE TypeId = " + FlowerTypeId.ToString + " AND "
        SQL = SQL + "       GradeId = " + FlowerGradeId.ToString + " AND "
        SQL = SQL + "       ColorId = " + FlowerColorId.ToString + " "
        If FlowerVarietyId.HasValue Then
            SQL = SQL + " AND  VarietyId = " + FlowerVarietyId.ToString
        Else
            SQL = SQL + " AND  VarietyId = -1 "
        End If


        Command.CommandText = SQL

        Try

            result = Command.ExecuteScalar

        Catch ex As Exception

            result = ""

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Opens its own connection and uses the variety id as given, with no -1 mapping. A missing
    ''' row, a NULL Code or any error yields an empty string.
    ''' </summary>
    Public Function GetJalreRiaFlowerCode(FlowerTypeId As Integer,
                                        FlowerGradeId As Integer,
                                        FlowerColorId As Integer,
                                        FlowerVarietyId As Integer) As String

        Dim sqlConn As New SqlClient.SqlConnection(ConnString)
        Dim sqlCmd As New SqlClient.SqlCommand

        Dim SQL As String
        Dim result As String

        Try

            sqlConn.Open()
            sqlCmd.Connection = sqlConn

            SQL = SQL + " SELECT Code FROM qryJalreRiaFlowersDictionary "
            SQL = SQL + " WHERE TypeId = " + FlowerTypeId.ToString + " AND "
            SQL = SQL + " GradeId = " + FlowerGradeId.ToString + " AND "
            SQL = SQL + " ColorId = " + FlowerColorId.ToString + " AND"
            SQL = SQL + " VarietyId = " + FlowerVarietyId.ToString

            sqlCmd.CommandText = SQL

            ' ExecuteScalar runs once for each check and again to fetch the value, so the same
            ' query can reach the server up to three times.
            If sqlCmd.ExecuteScalar IsNot Nothing AndAlso sqlCmd.ExecuteScalar IsNot DBNull.Value Then
                result = sqlCmd.ExecuteScalar
            Else
                result = ""
            End If

        Catch ex As Exception

            result = ""

        Finally

            sqlConn.Close()
            sqlCmd.Dispose()
            sqlConn.Dispose()

        End Try

        Return result

    End Function


End Class

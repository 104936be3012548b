' Reads and writes the flower catalogue in a SQL Server database: types, colours, grades,
' varieties, costs, labour, use types and standard codes, plus XML snapshots of them under a
' Flowers folder. Every database call opens its own SqlConnection from the connection string given
' to the constructor, so calls share no open state and can be made in any order. Queries are built
' as text: ids are formatted as integers or pass through ToIdValue and ToIdList, sort columns pass
' through the bracket-quoting helpers, and names have their apostrophes replaced. Most reads go
' through GetDataTable, and several multi-statement writes run in one SqlTransaction and return
' False on failure. Most XML writers rebuild FlowersTable.xml after writing their own file.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports System.IO
Imports JalriNo

Public Class DataManagerFlowers

    ''' <summary>
    ''' Set only by the constructor and never changed, so all methods of one instance talk to the
    ''' same database.
    ''' </summary>
    Private ConnString As String

    ''' <summary>
    ''' Only stores the string; no connection is opened or checked here, so a bad connection string
    ''' shows up on the first method that queries.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)

        ConnString = ConnectionString

    End Sub


    ''' <summary>
    ''' Returns one more than the largest idName value in tableName, read on its own connection
    ''' before the caller's insert. On an empty table MAX yields NULL, NULL + 1 stays NULL, and the
    ''' DBNull branch turns that into 0, so the first row gets id 0; with ids 0 to 7 present it
    ''' returns 8. tableName and idName are pasted into the SQL unquoted, and every call in this
    ''' class passes literal names.
    ''' </summary>
    Private Function GetNextId(ByVal tableName As String, ByVal idName As String) As Integer

        Dim dt As New DataTable
        Dim cn As New SqlConnection(ConnString)
        Dim value As Integer
        Dim strSQL As Object

        strSQL = "SELECT MAX(" & idName & ") + 1 AS maxId FROM " & tableName
        Dim command As New SqlDataAdapter(strSQL, cn)

        ' The connection is closed when Fill starts, so Fill opens and closes it by itself.
        command.Fill(dt)
        If dt.Rows(0)("maxId") Is DBNull.Value Then
            value = 0
        Else
            value = dt.Rows(0)("maxId")
        End If
        dt.Dispose()
        Return value

    End Function


    ''' <summary>
    ''' Runs strSQL and returns its rows as a new DataTable; most reads in the class come through
    ''' here. The connection is opened before Fill, so Fill leaves it open and the Finally closes
    ''' and disposes it, while any query error is rethrown to the caller.
    ''' </summary>
    Private Function GetDataTable(ByVal strSQL As String) As DataTable

        Dim dt As New DataTable()
        Dim cn As New SqlConnection(ConnString)

        Dim cmd As Data.SqlClient.SqlCommand = New Data.SqlClient.SqlCommand(strSQL, cn)
        Dim da As SqlDataAdapter
        cmd.Connection.Open()

        Try
            da = New SqlDataAdapter(strSQL, cn)
            da.Fill(dt)
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
            da.Dispose()
            cn.Dispose()
        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Doubles each closing bracket so the name can sit between [ and ] as one identifier, as the
    ''' ORDER BY [..] clauses below need; x]y becomes x]]y, which SQL Server reads back as the
    ''' column x]y. Opening brackets need no escaping inside brackets.
    ''' </summary>
    Private Shared Function EscapeBracketed(ByVal name As String) As String
        Return name.Replace("]", "]]")
    End Function

    ''' <summary>
    ''' Bracket-quotes each dot-separated part of a column name that may carry a table prefix. Each
    ''' part is trimmed, loses its outer brackets and has any inner ] doubled, so ' qryFlowers .
    ''' [Variety] ' becomes [qryFlowers].[Variety]. A dot inside a bracketed name is still taken as
    ''' a separator.
    ''' </summary>
    Private Shared Function QuoteColumnName(ByVal name As String) As String
        Dim parts() As String = name.Trim().Split("."c)
        For i As Integer = 0 To parts.Length - 1
            parts(i) = "[" & parts(i).Trim().TrimStart("["c).TrimEnd("]"c).Replace("]", "]]") & "]"
        Next
        Return String.Join(".", parts)
    End Function

    ''' <summary>
    ''' Maps a sort direction to ASC or DESC, ignoring case and surrounding spaces, so ' desc '
    ''' gives DESC. Null, empty or blank input gives an empty string, which leaves the server's
    ''' default ascending order, and any other word throws ArgumentException before it can reach the
    ''' SQL.
    ''' </summary>
    Private Shared Function ToSortMode(ByVal sortMode As String) As String
        If String.IsNullOrWhiteSpace(sortMode) Then Return ""
        Select Case sortMode.Trim().ToUpperInvariant()
            Case "ASC"
                Return "ASC"
            Case "DESC"
                Return "DESC"
            Case Else
                Throw New ArgumentException("Invalid sort direction.", "sortMode")
        End Select
    End Function

    ''' <summary>
    ''' Parses the text as an Integer and formats it back, so only digits and an optional sign reach
    ''' the SQL: ' 42 ' becomes 42 and '-1' stays -1. Text that is not a whole number throws
    ''' FormatException, a value beyond the Integer range throws OverflowException, and Nothing
    ''' fails on Trim, all before any query runs.
    ''' </summary>
    Private Shared Function ToIdValue(ByVal id As String) As String
        Return Integer.Parse(id.Trim()).ToString()
    End Function

    ''' <summary>
    ''' Turns a comma-separated id list into a clean list for an IN clause. Blank entries are
    ''' dropped and each remaining entry goes through Integer.Parse, so '3, ,07' yields 3,7; any
    ''' entry that is not a whole number throws FormatException.
    ''' </summary>
    Private Shared Function ToIdList(ByVal ids As String) As String
        Dim values As New List(Of String)
        For Each part As String In ids.Split(","c)
            If part.Trim() <> "" Then
                values.Add(Integer.Parse(part.Trim()).ToString())
            End If
        Next
        Return String.Join(",", values)
    End Function


#Region "Flowers"

    ''' <summary>
    ''' Every column of every flower type, ordered by name; WriteXMLFlowersTable builds its tree
    ''' from this list.
    ''' </summary>
    Public Function GetFlowers() As DataTable

        Dim strSQL As String

        strSQL = "SELECT * FROM tblFlowerTypes ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Returns Name under the alias FlowerName together with TypeId, for lists that bind to that
    ''' column name.
    ''' </summary>
    Public Function GetFlowerTypes() As DataTable

        Dim strSQL As String

        strSQL = "SELECT Name as FlowerName, TypeId FROM tblFlowerTypes ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Types that are neither generic nor assorted, with the plain Name column.
    ''' </summary>
    Public Function GetSpecificFlowerTypes() As DataTable

        Dim strSQL As String

        strSQL = "SELECT Name, TypeId FROM tblFlowerTypes WHERE IsGenericType = 0 AND IsAssorted = 0 ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function


    ''' <summary>
    ''' Same aliases as GetFlowerTypes but limited to types with IsGenericType = 0;
    ''' GetGenericFlowerTypes below covers the value 1.
    ''' </summary>
    Public Function GetNonGenericFlowerTypes() As DataTable

        Dim strSQL As String

        strSQL = "SELECT Name as FlowerName, TypeId FROM tblFlowerTypes WHERE IsGenericType = 0 ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function

    Public Function GetGenericFlowerTypes() As DataTable

        Dim strSQL As String

        strSQL = "SELECT Name as FlowerName, TypeId FROM tblFlowerTypes WHERE IsGenericType = 1 ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function


    ''' <summary>
    ''' An empty Active string lists all types. Any other value must parse as an integer and becomes
    ''' the filter, so '1' gives WHERE Active = 1 and 'yes' throws FormatException.
    ''' </summary>
    Public Function GetActivatedFlowerTypes(Active As String) As DataTable

        Dim strSQL As String
        strSQL = ""


        strSQL = strSQL & " SELECT Name as FlowerName, TypeId FROM tblFlowerTypes "

        If Active.CompareTo("") <> 0 Then
            strSQL = strSQL & " WHERE Active = " & ToIdValue(Active)
        End If

        strSQL = strSQL & " ORDER BY Name "

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Types that are active and neither generic nor assorted, with the same columns as
    ''' GetSpecificFlowerTypes.
    ''' </summary>
    Public Function GetSpecificAndActiveFlowerTypes() As DataTable

        Dim strSQL As String
        strSQL = ""

        strSQL = strSQL & " SELECT Name, TypeId FROM tblFlowerTypes "
        strSQL = strSQL & " WHERE Active = 1 AND IsGenericType = 0 AND IsAssorted = 0"
        strSQL = strSQL & " ORDER BY Name "

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Adds a type under the next TypeId. GetNextId runs before the Try, so an error there
    ''' propagates, while errors opening the connection or inserting return False.
    ''' </summary>
    Public Function InsertFlower(ByVal Name As String) As Boolean

        Dim blStatus As Boolean
        Dim idNumber As Integer
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As SqlCommand
        Dim strSQL As String

        idNumber = GetNextId("tblFlowerTypes", "TypeId")
        strSQL = "INSERT INTO tblFlowerTypes (TypeId, Name) VALUES "
        ' Apostrophes in the name are swapped for backticks rather than doubled, so Baby's breath
        ' is stored as Baby`s breath.
        strSQL = strSQL & "(" & idNumber.ToString & ", '" & Name.Replace("'", "`") & "')"

        Try

            cn.Open()
            cmd = New SqlCommand(strSQL, cn)
            cmd.ExecuteNonQuery()
            blStatus = True

        Catch
            blStatus = False
        Finally
            cn.Close()
            ' cmd is still Nothing when Open fails, hence the check before Dispose.
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try
        Return blStatus

    End Function


    ''' <summary>
    ''' Removes a type together with its labour, cost, colour and grade couplings in one
    ''' transaction: either every delete is committed, or the rollback restores them all and the
    ''' result is False.
    ''' </summary>
    Public Function DeleteFlower(ByVal Id As Integer) As Boolean

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As SqlCommand
        Dim strSQL As String
        Dim trans As SqlTransaction
        cmd = New SqlCommand()

        Try
            cn.Open()
            trans = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = trans

            ' Delete flower couplings...
            strSQL = "DELETE FROM tblFlowerLabor WHERE TypeId = " & Id.ToString()
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            strSQL = "DELETE FROM tblFlowerCost WHERE TypeId = " & Id.ToString()
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            strSQL = "DELETE FROM tblFlowerTypesAndColors WHERE TypeId = " & Id.ToString()
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            strSQL = "DELETE FROM tblFlowerTypesAndGrades WHERE TypeId = " & Id.ToString()
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            ' The type row goes last, after the rows in the four coupling tables that carry its
            ' TypeId.
            strSQL = "DELETE FROM tblFlowerTypes WHERE TypeId = " & Id.ToString()
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            trans.Commit()
            Return True

        Catch
            ' trans is Nothing when Open or BeginTransaction failed, so the rollback is skipped in
            ' that case.
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Renames a type. The affected row count is not checked, so an unknown Id updates nothing and
    ''' still returns True.
    ''' </summary>
    Public Function UpdateFlower(ByVal Id As Integer, ByVal Name As String) As Boolean

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As SqlCommand
        Dim strSQL As String

        strSQL = "UPDATE tblFlowerTypes SET Name = '" & Name.Replace("'", "`") & "'"
        strSQL = strSQL & " WHERE TypeId = " & Id.ToString()

        Try
            cn.Open()
            cmd = New SqlCommand(strSQL, cn)
            cmd.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Writes TypeId and Name of all types to &lt;Path&gt;/Flowers/FlowerTypes.xml through
    ''' DataSet.WriteXml, one tblFlowerTypes element per row, and also rebuilds FlowersTable.xml.
    ''' </summary>
    Public Sub WriteXMLFlowers(ByVal Path As String)

        Dim strSQL As Object
        Dim fs As FileStream
        Dim FlowersDataAdapter As SqlDataAdapter
        Dim cn As New SqlConnection(ConnString)
        Dim ds As DataSet
        Dim fileName As String = Path & "/Flowers/FlowerTypes.xml"

        strSQL = "SELECT TypeId, Name FROM tblFlowerTypes"
        strSQL = strSQL + " ORDER BY Name"
        FlowersDataAdapter = New SqlDataAdapter(strSQL, cn)

        ds = New DataSet()
        FlowersDataAdapter.Fill(ds, "tblFlowerTypes")

        ' FileMode.Create empties an existing file at once, so if WriteXMLFlowersTable throws, the
        ' Finally closes an empty FlowerTypes.xml.
        fs = New FileStream(fileName, FileMode.Create, FileAccess.Write)
        Try
            WriteXMLFlowersTable(Path)
            ds.WriteXml(fs)
        Finally
            fs.Close()
        End Try
        ds.Dispose()

    End Sub

    ''' <summary>
    ''' With ColorsAdded, the colours coupled to FlowerId go to FlowerColorsAdded.xml; otherwise all
    ''' colours not coupled to it go to FlowerColorsNotAdded.xml. Both files use tblFlowerColors as
    ''' the row element, and FlowersTable.xml is rebuilt afterwards.
    ''' </summary>
    Public Sub WriteXMLFlowerColors(ByVal Path As String, ByVal FlowerId As Integer, ByVal ColorsAdded As Boolean)

        Dim strSQL, fileName, Colors As String
        Dim fs As FileStream
        Dim FlowerColorsDataAdapter As SqlDataAdapter
        Dim cn As New SqlConnection(ConnString)
        Dim ds As DataSet
        Dim dt As DataTable
        Dim dr As DataRow

        If ColorsAdded Then
            strSQL = "SELECT tblFlowerColors.ColorId, tblFlowerColors.Name "
            strSQL = strSQL & "FROM tblFlowerColors, tblFlowerTypesAndColors WHERE "
            strSQL = strSQL & "tblFlowerTypesAndColors.TypeId = " & FlowerId.ToString
            strSQL = strSQL & " AND tblFlowerColors.ColorId = tblFlowerTypesAndColors.ColorId"
            strSQL = strSQL & " ORDER BY tblFlowerColors.Name"
            fileName = Path & "/Flowers/FlowerColorsAdded.xml"
        Else
            dt = New DataTable
            strSQL = "SELECT TypeId, ColorId FROM tblFlowerTypesAndColors WHERE TypeId = " & FlowerId.ToString
            FlowerColorsDataAdapter = New SqlDataAdapter(strSQL, cn)
            FlowerColorsDataAdapter.Fill(dt)
            ' Colors starts as Nothing, which VB treats as an empty string both when concatenating
            ' and in the <> "" test below, so a type with no couplings falls to the unfiltered
            ' query.
            For Each dr In dt.Rows
                Colors = Colors + CStr(dr("ColorId")) + ","
            Next

            If Colors <> "" Then
                strSQL = "SELECT * FROM tblFlowerColors WHERE ColorId "
                ' Mid drops the trailing comma: couplings to colours 3 and 7 build '3,7,' and the
                ' clause becomes NOT IN (3,7).
                strSQL = strSQL & "NOT IN (" & Mid(Colors, 1, Len(Colors) - 1) & ")"
                strSQL = strSQL + "ORDER BY Name"
            Else
                strSQL = "SELECT * FROM tblFlowerColors ORDER BY Name"
            End If

            fileName = Path & "/Flowers/FlowerColorsNotAdded.xml"
        End If

        ' A new adapter replaces the one used for the coupling lookup, now running the final
        ' query.
        FlowerColorsDataAdapter = New SqlDataAdapter(strSQL, cn)

        ds = New DataSet()
        FlowerColorsDataAdapter.Fill(ds, "tblFlowerColors")

        fs = New FileStream(fileName, FileMode.Create, FileAccess.Write)
        ds.WriteXml(fs)
        fs.Close()

        WriteXMLFlowersTable(Path)

        ds.Dispose()
        FlowerColorsDataAdapter.Dispose()
        cn.Dispose()

    End Sub


#End Region

#Region "Flower (colors)"

    ''' <summary>
    ''' Colours coupled to one type, read from the qryFlowerTypesAndColors view and ordered by its
    ''' Color column.
    ''' </summary>
    Public Function GetFlowerColors(ByVal FlowerId As Integer) As DataTable

        Dim strSQL As String

        strSQL = "SELECT * FROM qryFlowerTypesAndColors WHERE TypeId = " & FlowerId.ToString
        strSQL = strSQL + " ORDER BY Color"
        Return GetDataTable(strSQL)

    End Function


    ''' <summary>
    ''' sortBy is placed whole inside one pair of brackets, so a name such as table.column is read
    ''' as a single column name; the methods that call QuoteColumnName accept a table prefix.
    ''' </summary>
    Public Function GetFlowerTypesAndColors(ByVal sortBy As String, ByVal sortMode As String) As DataTable

        Dim strSQL As String

        strSQL = "SELECT * FROM qryFlowerTypesAndColors"
        strSQL = strSQL + " ORDER BY [" & EscapeBracketed(sortBy) & "] " & ToSortMode(sortMode)
        Return GetDataTable(strSQL)

    End Function


    ''' <summary>
    ''' Every colour, generic or not, ordered by name.
    ''' </summary>
    Public Function GetFlowerColors() As DataTable

        Dim strSQL As String

        strSQL = "SELECT * FROM tblFlowerColors ORDER BY Name"
        Return GetDataTable(strSQL)
    End Function


    ''' <summary>
    ''' Generic colours only (IsGenericColor = 1); GetFlowerNotColorGenerics returns the rest.
    ''' </summary>
    Public Function GetFlowerColorGenerics() As DataTable

        Dim strSQL As String

        strSQL = "SELECT * FROM tblFlowerColors WHERE IsGenericColor = 1 ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function

    Public Function GetFlowerNotColorGenerics() As DataTable

        Dim strSQL As String

        strSQL = "SELECT * FROM tblFlowerColors WHERE IsGenericColor = 0 ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function

#End Region

#Region "Flower Grades"

    ''' <summary>
    ''' Each call creates a new grade row, with its id from GetNextId, and couples it to the type.
    ''' All three statements share one transaction. CreationDate goes into the SQL text as
    ''' yyyyMMdd HH:mm:ss, which the server reads the same under any language.
    ''' </summary>
    Public Function InsertFlowerGrade(ByVal FlowerId As Integer, ByVal GradeId As Integer, ByVal Grade As String, ByVal CreatedBy As String, ByVal CreationDate As Date) As Boolean

        ' Result flag; every path below returns directly, so its value is never read.
        Dim blStatus As Boolean
        Dim idNumber As Integer
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim trans As SqlTransaction
        Dim strSQL As String

        ' The id is taken before the transaction starts, on a separate connection, and both
        ' inserts below use it.
        idNumber = GetNextId("tblFlowerGrades", "GradeId")

        Try

            cn.Open()
            trans = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = trans

            ' Cost rows stored for this type under GradeId -1 are cleared in the same transaction
            ' as the new grade.
            strSQL = "DELETE FROM tblFlowerCost WHERE TypeId = " & FlowerId.ToString
            strSQL = strSQL & " AND GradeId = -1"
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            strSQL = "INSERT INTO tblFlowerGrades (GradeId, Name, CreatedBy, CreationDate) VALUES "
            ' Grade swaps apostrophes for backticks like the other names, while CreatedBy has them
            ' doubled, so an apostrophe in CreatedBy is stored unchanged.
            strSQL = strSQL & "(" & idNumber.ToString & ",'" & Grade.Replace("'", "`") & "','" & Replace(CreatedBy, "'", "''") & "','" & CreationDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "')"
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            ' The coupling row ties the new grade to FlowerId; WriteXMLFlowerGrades and
            ' GetGradesFlowers find the grades of a type only through such rows.
            strSQL = "INSERT INTO tblFlowerTypesAndGrades (TypeId, GradeId) VALUES "
            strSQL = strSQL & "(" & FlowerId.ToString & "," & idNumber.ToString & ")"
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            trans.Commit()
            Return True

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Removes the grade's couplings to every type and then the grade row, in one transaction. Cost
    ''' rows that use the GradeId are not touched.
    ''' </summary>
    Public Function DeleteFlowerGrade(ByVal GradeId As Integer) As Boolean

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim trans As SqlTransaction
        Dim strSQL As String

        Try
            cn.Open()
            trans = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = trans

            strSQL = "DELETE FROM tblFlowerTypesAndGrades WHERE "
            strSQL = strSQL + "GradeId = " & GradeId.ToString
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            strSQL = "DELETE FROM tblFlowerGrades WHERE "
            strSQL = strSQL + "GradeId = " & GradeId.ToString
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            trans.Commit()
            Return True

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Renames a grade and stamps ModifiedBy and ModificationDate, with ModifiedBy apostrophes
    ''' doubled and the date in the same invariant format as on insert. An unknown GradeId still
    ''' returns True.
    ''' </summary>
    Public Function UpdateFlowerGrade(ByVal GradeId As Integer, ByVal Grade As String, ByVal ModifiedBy As String, ByVal ModificationDate As Date) As Boolean

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As SqlCommand
        Dim strSQL As String

        strSQL = "UPDATE tblFlowerGrades SET "
        strSQL = strSQL & "Name = '" & Grade.Replace("'", "`") & "', ModifiedBy = '" & Replace(ModifiedBy, "'", "''") & "', ModificationDate = '" & ModificationDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' WHERE GradeId = " & GradeId.ToString

        Try
            cn.Open()
            cmd = New SqlCommand(strSQL, cn)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' FlowerId is text and goes through ToIdValue, so a value that is not a whole number throws
    ''' before any connection is opened.
    ''' </summary>
    Public Function GetFlowerGrades(ByVal FlowerId As String) As DataTable

        Dim dt As New DataTable
        Dim dataAdapter As SqlDataAdapter
        Dim cn As New SqlConnection(ConnString)
        Dim strSQL As String
        Dim command As SqlCommand

        strSQL = "SELECT * FROM qryFlowerTypesAndGrades WHERE TypeId = " & ToIdValue(FlowerId)
        strSQL = strSQL + " ORDER BY Grade"
        command = New SqlCommand(strSQL, cn)
        ' Opening here means Fill finds the connection open and leaves it open; the Finally closes
        ' it.
        command.Connection.Open()

        Try
            dataAdapter = New SqlDataAdapter(strSQL, cn)
            dataAdapter.Fill(dt)
        Catch ex As Exception
            Throw (ex)
        Finally
            cn.Close()
            command.Dispose()
            dataAdapter.Dispose()
            cn.Dispose()
        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Every row of the type-grade view, ordered by grade name, with no type filter.
    ''' </summary>
    Public Function GetFlowerGrades() As DataTable

        Dim dt As New DataTable
        Dim dataAdapter As SqlDataAdapter
        Dim cn As New SqlConnection(ConnString)
        Dim strSQL As String
        Dim command As SqlCommand

        strSQL = "SELECT * FROM qryFlowerTypesAndGrades "
        strSQL = strSQL + " ORDER BY Grade"
        command = New SqlCommand(strSQL, cn)
        command.Connection.Open()

        Try
            dataAdapter = New SqlDataAdapter(strSQL, cn)
            dataAdapter.Fill(dt)
        Catch ex As Exception
            Throw (ex)
        Finally
            cn.Close()
            command.Dispose()
            dataAdapter.Dispose()
            cn.Dispose()
        End Try

        Return dt

    End Function
    ''' <summary>
    ''' Writes the grades coupled to FlowerId, joined through tblFlowerTypesAndGrades, to
    ''' &lt;Path&gt;/Flowers/FlowerGrades.xml with tblFlowerGrades as the row element, then rebuilds
    ''' FlowersTable.xml. The file is rewritten on each call, whatever type it held before.
    ''' </summary>
    Public Sub WriteXMLFlowerGrades(ByVal Path As String, ByVal FlowerId As Integer)

        Dim strSQL, fileName, Colors As String
        Dim fs As FileStream
        Dim FlowerGradesDataAdapter As SqlDataAdapter
        Dim cn As New SqlConnection(ConnString)
        Dim ds As DataSet

        fileName = Path & "/Flowers/FlowerGrades.xml"
        strSQL = "SELECT tblFlowerGrades.GradeId, tblFlowerGrades.Name "
        strSQL = strSQL & "FROM tblFlowerGrades, tblFlowerTypesAndGrades WHERE "
        strSQL = strSQL & "tblFlowerTypesAndGrades.TypeId = " & FlowerId.ToString
        strSQL = strSQL & " AND tblFlowerGrades.GradeId = tblFlowerTypesAndGrades.GradeId"
        strSQL = strSQL & " ORDER BY tblFlowerGrades.Name"

        FlowerGradesDataAdapter = New SqlDataAdapter(strSQL, cn)

        ds = New DataSet()
        FlowerGradesDataAdapter.Fill(ds, "tblFlowerGrades")

        fs = New FileStream(fileName, FileMode.Create, FileAccess.Write)
        ds.WriteXml(fs)
        fs.Close()

        WriteXMLFlowersTable(Path)

        ds.Dispose()
        FlowerGradesDataAdapter.Dispose()
        cn.Dispose()

    End Sub

    ''' <summary>
    ''' Writes FlowerId and Variety of every variety of the type FlowerId to FlowerVarieties.xml,
    ''' ordered by name, then rebuilds FlowersTable.xml.
    ''' </summary>
    Public Sub WriteXMLFlowerVarieties(ByVal Path As String, ByVal FlowerId As Integer)

        Dim strSQL, fileName, Colors As String
        Dim fs As FileStream
        Dim FlowerGradesDataAdapter As SqlDataAdapter
        Dim cn As New SqlConnection(ConnString)
        Dim ds As DataSet

        fileName = Path & "\Flowers\FlowerVarieties.xml"
        strSQL = "SELECT FlowerId, Variety FROM tblFlowers WHERE "
        strSQL = strSQL & "TypeId = " & FlowerId.ToString
        strSQL = strSQL + " ORDER BY Variety"

        FlowerGradesDataAdapter = New SqlDataAdapter(strSQL, cn)

        ds = New DataSet()
        ' The rows are written under the element name tblFlowerGrades, so readers of
        ' FlowerVarieties.xml must look for that name.
        FlowerGradesDataAdapter.Fill(ds, "tblFlowerGrades")

        fs = New FileStream(fileName, FileMode.Create, FileAccess.Write)
        ds.WriteXml(fs)
        fs.Close()

        WriteXMLFlowersTable(Path)

        ds.Dispose()
        FlowerGradesDataAdapter.Dispose()
        cn.Dispose()

    End Sub

#End Region

#Region "Flower Cost"

    ''' <summary>
    ''' Sets the cost of one company, type, grade and colour for one season, where season 0 holds
    ''' the default that GetFlowerCost falls back to. The existing row for the key is always
    ''' deleted; a new one is inserted only when the cost is positive and either differs from the
    ''' default or is the default itself.
    ''' </summary>
    Public Function InsertFlowerCost(ByVal CompanyId As Integer, ByVal FlowerId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal SeasonId As Integer, ByVal Cost As Single) As Boolean

        Dim blStatus As Boolean
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim trans As SqlTransaction
        Dim strSQL As String
        Dim DefaultCost As Single

        ' The default is read before the transaction, on another connection, through the
        ' five-argument GetFlowerCost with season 0, which returns 0 when no default is stored.
        DefaultCost = GetFlowerCost(CompanyId, FlowerId, GradeId, ColorId, 0)

        Try
            cn.Open()
            trans = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = trans

            strSQL = "DELETE FROM tblFlowerCost WHERE SeasonId = " & SeasonId.ToString
            strSQL = strSQL + " AND TypeId = " & FlowerId.ToString
            strSQL = strSQL + " AND ColorId = " & ColorId.ToString
            strSQL = strSQL + " AND GradeId = " & GradeId.ToString
            strSQL = strSQL + " AND CompanyId = " & CompanyId.ToString
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            ' With a default of 0.5: season 3 at 0.5 only deletes, so season 3 then falls back to
            ' the default; season 3 at 0.6 inserts 0.6; season 0 at 0.5 rewrites the default; any
            ' cost of 0 or less leaves the key with no row.
            If (Cost <> DefaultCost Or SeasonId = 0) And Cost > 0 Then
                strSQL = "INSERT INTO tblFlowerCost (CompanyId, SeasonId, TypeId, GradeId, ColorId, Cost) VALUES "
                strSQL = strSQL & "(" & CompanyId.ToString
                strSQL = strSQL & "," & SeasonId.ToString & "," & FlowerId.ToString
                ' The invariant culture keeps the decimal point a dot, so 0.5 is written as 0.5
                ' and not 0,5 under a comma culture.
                strSQL = strSQL & "," & GradeId.ToString & "," & ColorId.ToString & "," & Cost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()
            End If

            trans.Commit()
            Return True

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the season's cost and falls back to the season 0 default when the season row is
    ''' missing or holds 0. For season 2 with no row and a default of 1.2 the result is 1.2; with
    ''' neither row it is 0, so 0 also means that no cost is stored.
    ''' </summary>
    Public Function GetFlowerCost(ByVal CompanyId As Integer, ByVal FlowerId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal SeasonId As Integer) As Single

        Dim cost As Single = 0
        Dim dt As New DataTable
        Dim strSQL As String

        strSQL = "SELECT Cost FROM tblFlowerCost WHERE SeasonId = " & SeasonId.ToString
        strSQL = strSQL + " AND TypeId = " & FlowerId.ToString
        strSQL = strSQL + " AND ColorId = " & ColorId.ToString
        strSQL = strSQL + " AND GradeId = " & GradeId.ToString
        strSQL = strSQL + " AND CompanyId = " & CompanyId.ToString
        dt = GetDataTable(strSQL)

        If dt.Rows.Count > 0 Then
            cost = CSng(dt.Rows(0)("Cost"))
        End If


        ' When SeasonId is already 0, season 0 is not read a second time and a missing row simply
        ' returns 0.
        If cost = 0 And SeasonId <> 0 Then

            strSQL = "SELECT Cost FROM tblFlowerCost WHERE SeasonId = 0"
            strSQL = strSQL + " AND TypeId = " & FlowerId.ToString
            strSQL = strSQL + " AND ColorId = " & ColorId.ToString
            strSQL = strSQL + " AND GradeId = " & GradeId.ToString
            strSQL = strSQL + " AND CompanyId = " & CompanyId.ToString
            dt = GetDataTable(strSQL)

            If dt.Rows.Count > 0 Then

                cost = CSng(dt.Rows(0)("Cost"))

            End If

        End If

        Return cost

    End Function


    ''' <summary>
    ''' All cost rows of one company from qryFlowerCost, sorted by the view's Flower, Grade, Color
    ''' and Season columns.
    ''' </summary>
    Public Function GetFlowerCost(ByVal CompanyId As Integer) As DataTable

        Dim strSQL As String

        strSQL = "SELECT * FROM qryFlowerCost"
        strSQL = strSQL & " WHERE CompanyId = " & CompanyId.ToString
        strSQL = strSQL & " ORDER BY Flower, Grade, Color, Season"
        Return GetDataTable(strSQL)

    End Function


    ''' <summary>
    ''' Returns the cost rows of one type and colour for a company, one per grade, with the season's
    ''' price laid over the default. The season 0 rows are read first, and for SeasonId 0 they are
    ''' returned as they are.
    ''' </summary>
    Public Function GetFlowerCost(ByVal CompanyId As Integer, ByVal FlowerId As Integer, ByVal ColorId As Integer, ByVal SeasonId As Integer) As DataTable

        Dim strSQL As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim dt2 As DataTable

        strSQL = "SELECT * FROM qryFlowerCost"
        strSQL = strSQL + " WHERE TypeId = " & FlowerId.ToString
        strSQL = strSQL + " AND ColorId = " & ColorId.ToString
        strSQL = strSQL + " AND CompanyId = " & CompanyId.ToString
        strSQL = strSQL + " AND SeasonId = 0"
        strSQL = strSQL + " ORDER BY Flower, Grade, Color"
        dt = GetDataTable(strSQL)

        If SeasonId <> 0 Then

            ' With no default rows at all, the season's own rows are returned instead.
            If dt.Rows.Count = 0 Then

                strSQL = "SELECT * FROM qryFlowerCost"
                strSQL = strSQL + " WHERE TypeId = " & FlowerId.ToString
                strSQL = strSQL + " AND ColorId = " & ColorId.ToString
                strSQL = strSQL + " AND CompanyId = " & CompanyId.ToString
                strSQL = strSQL + " AND SeasonId = " & SeasonId.ToString
                strSQL = strSQL + " ORDER BY Flower, Grade, Color"
                dt = GetDataTable(strSQL)

            Else

                ' Otherwise each default row keeps its columns, SeasonId 0 included, and only Cost
                ' is replaced by a positive season price for the same grade. In this case grades
                ' priced only for the season, without a default, do not appear.
                For Each dr In dt.Rows

                    strSQL = "SELECT Cost FROM tblFlowerCost WHERE SeasonId = " & SeasonId.ToString
                    strSQL = strSQL + " AND TypeId = " & CStr(dr("TypeId"))
                    strSQL = strSQL + " AND ColorId = " & CStr(dr("ColorId"))
                    strSQL = strSQL + " AND GradeId = " & CStr(dr("GradeId"))
                    strSQL = strSQL + " AND CompanyId = " & CStr(dr("CompanyId"))

                    dt2 = GetDataTable(strSQL)

                    If dt2.Rows.Count > 0 Then

                        ' A late-bound comparison on the stored value; a zero or negative season
                        ' price leaves the default in place.
                        If dt2.Rows(0)("Cost") > 0 Then

                            dr("Cost") = CSng(dt2.Rows(0)("Cost"))
                            ' AcceptChanges marks the overwritten row as unchanged, so the table
                            ' looks freshly loaded to a caller that checks row state or saves
                            ' through an adapter.
                            dr.AcceptChanges()

                        End If

                    End If

                Next

            End If

        End If

        Return dt

    End Function

#End Region

#Region "Flower Labor"

    ''' <summary>
    ''' Replaces the labour cost of a type for a company. The old row is deleted and a new one is
    ''' inserted only when cost is positive, so passing 0 clears it, and both steps share one
    ''' transaction.
    ''' </summary>
    Public Function InsertFlowerLabor(ByVal CompanyId As Integer, ByVal flowerId As Integer, ByVal cost As Single) As Boolean

        Dim blStatus As Boolean
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim trans As SqlTransaction
        Dim strSQL As String

        Try
            cn.Open()
            trans = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = trans

            strSQL = "DELETE FROM tblFlowerLabor WHERE TypeId = " & flowerId.ToString
            strSQL = strSQL + " AND CompanyId = " & CompanyId.ToString
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            If cost > 0 Then
                strSQL = "INSERT INTO tblFlowerLabor (CompanyId, TypeId, Labor) VALUES "
                strSQL = strSQL & "(" & CompanyId.ToString
                strSQL = strSQL & "," & flowerId.ToString & "," & cost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()
            End If

            trans.Commit()
            Return True

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the Labor value for the company and type, or 0 when no row exists, which is what
    ''' InsertFlowerLabor leaves for a cost of 0.
    ''' </summary>
    Public Function GetFlowerLabor(ByVal CompanyId As Integer, ByVal flowerId As Integer) As Single

        Dim cost As Single = 0
        Dim dt As DataTable
        Dim strSQL As String

        strSQL = "SELECT Labor FROM tblFlowerLabor WHERE TypeId = " & flowerId.ToString
        strSQL = strSQL + " AND CompanyId = " & CompanyId.ToString
        dt = GetDataTable(strSQL)

        If dt.Rows.Count > 0 Then
            cost = CSng(dt.Rows(0)("Labor"))
        End If
        dt.Dispose()
        Return cost

    End Function

#End Region

#Region "Flower Varieties"

    ''' <summary>
    ''' Adds a variety and hands its new id back through the ByRef FlowerId, or -1 when the insert
    ''' fails; the return value says the same. Optional values are written as NULL: SecondaryColorId
    ''' -1, any negative substitute id, and empty text.
    ''' </summary>
    Public Function InsertVariety(ByRef FlowerId As Integer, ByVal TypeId As Integer, ByVal variety As String, ByVal PrimaryColorId As Integer, ByVal SecondaryColorId As Single, ByVal Breeder As String, ByVal Description As String, ByVal SellingPoints As String, ByVal SubstituteId1 As Integer, ByVal SubstituteId2 As Integer, ByVal SubstituteId3 As Integer, ByVal SubstituteId4 As Integer) As Boolean

        Dim blStatus As Boolean = False
        Dim strSQL As String

        ' GetNextId runs outside the Try, so a failure there throws instead of returning False,
        ' and FlowerId keeps whatever the caller passed.
        FlowerId = GetNextId("tblFlowers", "FlowerId")

        strSQL = "INSERT INTO tblFlowers (FlowerId, TypeId, Variety"
        strSQL = strSQL + ", PrimaryColorId, SecondaryColorId, Breeder, Description"
        strSQL = strSQL + ", SellingPoints, SubstituteId1, SubstituteId2, SubstituteId3, SubstituteId4) VALUES "
        strSQL = strSQL & "(" & FlowerId.ToString & "," & TypeId.ToString & ",'"
        strSQL = strSQL & variety.Replace("'", "`") & "'," & PrimaryColorId.ToString

        If SecondaryColorId <> -1 Then
            ' SecondaryColorId is a Single formatted with the current culture; whole values such
            ' as 5 print as 5.
            strSQL = strSQL & "," & SecondaryColorId.ToString
        Else
            strSQL = strSQL & ",NULL"
        End If

        ' VB compares a Nothing string as equal to "", so Nothing and empty text both produce
        ' NULL.
        If Breeder <> "" Then
            strSQL = strSQL & ",'" & Breeder.Replace("'", "`") & "'"
        Else
            strSQL = strSQL & ",NULL"
        End If

        If Description <> "" Then
            strSQL = strSQL & ",'" & Description.Replace("'", "`") & "'"
        Else
            strSQL = strSQL & ",NULL"
        End If

        If SellingPoints <> "" Then
            strSQL = strSQL & ",'" & SellingPoints.Replace("'", "`") & "'"
        Else
            strSQL = strSQL & ",NULL"
        End If


        ' Substitute ids use >= 0, so 0 is stored as an id and only negative values mean no
        ' substitute.
        If SubstituteId1 >= 0 Then
            strSQL = strSQL & "," & SubstituteId1.ToString
        Else
            strSQL = strSQL & ",NULL"
        End If

        If SubstituteId2 >= 0 Then
            strSQL = strSQL & "," & SubstituteId2.ToString
        Else
            strSQL = strSQL & ",NULL"
        End If

        If SubstituteId3 >= 0 Then
            strSQL = strSQL & "," & SubstituteId3.ToString
        Else
            strSQL = strSQL & ",NULL"
        End If

        If SubstituteId4 >= 0 Then
            strSQL = strSQL & "," & SubstituteId4.ToString
        Else
            strSQL = strSQL & ",NULL"
        End If

        strSQL = strSQL & ")"

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            blStatus = True
        Catch ex As Exception
            FlowerId = -1
            blStatus = False
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return blStatus

    End Function


    ''' <summary>
    ''' Rewrites every descriptive column of the variety in one UPDATE, so callers must pass the
    ''' current values of fields they do not mean to change; empty text, SecondaryColorId -1 and
    ''' negative substitute ids set the column to NULL. An unknown FlowerId updates nothing and
    ''' still returns True.
    ''' </summary>
    Public Function UpdateVariety(ByVal FlowerId As Integer, ByVal TypeId As Integer, ByVal variety As String, ByVal PrimaryColorId As Integer, ByVal SecondaryColorId As Single, ByVal Breeder As String, ByVal Description As String, ByVal SellingPoints As String, ByVal SubstituteId1 As Integer, ByVal SubstituteId2 As Integer, ByVal SubstituteId3 As Integer, ByVal SubstituteId4 As Integer) As Boolean

        Dim blStatus As Boolean = False
        Dim strSQL As String

        strSQL = "UPDATE tblFlowers SET"
        strSQL = strSQL & " TypeId = " & TypeId.ToString
        strSQL = strSQL & ", Variety = '" & variety.Replace("'", "`") & "'"
        strSQL = strSQL & ", PrimaryColorId = " & PrimaryColorId.ToString

        If SecondaryColorId <> -1 Then
            strSQL = strSQL & ", SecondaryColorId = " & SecondaryColorId.ToString
        Else
            strSQL = strSQL + ", SecondaryColorId = NULL"
        End If

        If Breeder <> "" Then
            strSQL = strSQL & ", Breeder = '" & Breeder.Replace("'", "`") & "'"
        Else
            strSQL = strSQL + ", Breeder = NULL"
        End If

        If Description <> "" Then
            strSQL = strSQL & ", Description = '" & Description.Replace("'", "`") & "'"
        Else
            strSQL = strSQL + ", Description = NULL"
        End If

        If SellingPoints <> "" Then
            strSQL = strSQL & ", SellingPoints = '" & SellingPoints.Replace("'", "`") & "'"
        Else
            strSQL = strSQL + ", SellingPoints = NULL"
        End If

        If SubstituteId1 >= 0 Then
            strSQL = strSQL & ", SubstituteId1 = " & SubstituteId1.ToString
        Else
            strSQL = strSQL & ", SubstituteId1 = NULL"
        End If

        If SubstituteId2 >= 0 Then
            strSQL = strSQL & ", SubstituteId2 = " & SubstituteId2.ToString
        Else
            strSQL = strSQL & ", SubstituteId2 = NULL"
        End If

        If SubstituteId3 >= 0 Then
            strSQL = strSQL & ", SubstituteId3 = " & SubstituteId3.ToString
        Else
            strSQL = strSQL & ", SubstituteId3 = NULL"
        End If

        If SubstituteId4 >= 0 Then
            strSQL = strSQL & ", SubstituteId4 = " & SubstituteId4.ToString
        Else
            strSQL = strSQL & ", SubstituteId4 = NULL"
        End If

        strSQL = strSQL & " WHERE FlowerId = " & FlowerId.ToString

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            blStatus = True
        Catch ex As Exception
            blStatus = False
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return blStatus

    End Function

    ''' <summary>
    ''' Updates only the technical columns whose argument passes its test, so one call can change
    ''' any subset. Numbers of -1 or more are written, -1 included, while lower values such as -2
    ''' leave the column alone; text is skipped when empty, and enums when outside their defined
    ''' range.
    ''' </summary>
    Public Function UpdateTechnicalSpecifications(ByVal FlowerId As Integer, ByVal VaseLife As Integer, ByVal OpeningPercentage As Single, ByVal FlowersPerStem As Integer, ByVal BudSize As Single, ByVal FlowerSize As Single, ByVal PrimaryRHS As String, ByVal SecondaryRHS As String, ByVal StemStrength As StemStrengths, ByVal StemLength30 As Single, ByVal StemLength40 As Single, ByVal StemLength50 As Single, ByVal StemLength60 As Single, ByVal StemLength70 As Single, ByVal StemLength80 As Single, ByVal ProductivityWeek1 As Integer, ByVal ProductivityWeek2 As Integer, ByVal ProductivityWeek3 As Integer, ByVal ProductivityWeek4 As Integer, ByVal ProductivityWeek5 As Integer, ByVal Productivity1 As Single, ByVal Productivity2 As Single, ByVal Productivity3 As Single, ByVal Productivity4 As Single, ByVal Productivity5 As Integer, ByVal Scent As FlowerScents) As Boolean

        Dim strSQL As String = ""
        Dim bln As Boolean = False

        ' Each accepted field appends 'Column = value,', so the list always ends in a comma that
        ' is cut off before the UPDATE is formed.
        If VaseLife >= -1 Then
            strSQL = strSQL & "VaseLife = " & VaseLife.ToString & ","
        End If

        If OpeningPercentage >= -1 Then
            strSQL = strSQL & "OpeningPercentage = " & OpeningPercentage.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        End If

        If FlowersPerStem >= -1 Then
            strSQL = strSQL & "FlowersPerStem = " & FlowersPerStem.ToString & ","
        End If

        If BudSize >= -1 Then
            strSQL = strSQL & "BudSize = " & BudSize.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        End If

        If FlowerSize >= -1 Then
            strSQL = strSQL & "FlowerSize = " & FlowerSize.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        End If

        If Not PrimaryRHS = "" Then
            ' RHS codes double their apostrophes, unlike variety names, which swap them for
            ' backticks.
            strSQL = strSQL & "PrimaryRHS = '" & Replace(PrimaryRHS, "'", "''") & "',"
        End If

        If Not SecondaryRHS = "" Then
            strSQL = strSQL & "SecondaryRHS = '" & Replace(SecondaryRHS, "'", "''") & "',"
        End If

        ' StemStrength is written as its integer 0 to 2; any other number cast to the enum skips
        ' the column.
        If StemStrength >= StemStrengths.weak And StemStrength <= StemStrengths.strong Then
            strSQL = strSQL & "StemStrength = " & CInt(StemStrength).ToString & ","
        End If

        If StemLength30 >= -1 Then
            strSQL = strSQL & "StemLength30 = " & StemLength30.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        End If

        If StemLength40 >= -1 Then
            strSQL = strSQL & "StemLength40 = " & StemLength40.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        End If

        If StemLength50 >= -1 Then
            strSQL = strSQL & "StemLength50 = " & StemLength50.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        End If

        If StemLength60 >= -1 Then
            strSQL = strSQL & "StemLength60 = " & StemLength60.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        End If

        If StemLength70 >= -1 Then
            strSQL = strSQL & "StemLength70 = " & StemLength70.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        End If

        If StemLength80 >= -1 Then
            strSQL = strSQL & "StemLength80 = " & StemLength80.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        End If


        If ProductivityWeek1 >= -1 Then
            strSQL = strSQL & "ProductivityWeek1 = " & ProductivityWeek1.ToString & ","
        End If

        If ProductivityWeek2 >= -1 Then
            strSQL = strSQL & "ProductivityWeek2 = " & ProductivityWeek2.ToString & ","
        End If

        If ProductivityWeek3 >= -1 Then
            strSQL = strSQL & "ProductivityWeek3 = " & ProductivityWeek3.ToString & ","
        End If

        If ProductivityWeek4 >= -1 Then
            strSQL = strSQL & "ProductivityWeek4 = " & ProductivityWeek4.ToString & ","
        End If

        If ProductivityWeek5 >= -1 Then
            strSQL = strSQL & "ProductivityWeek5 = " & ProductivityWeek5.ToString & ","
        End If

        If Productivity1 >= -1 Then
            strSQL = strSQL & "Productivity1 = " & Productivity1.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        End If

        If Productivity2 >= -1 Then
            strSQL = strSQL & "Productivity2 = " & Productivity2.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        End If

        If Productivity3 >= -1 Then
            strSQL = strSQL & "Productivity3 = " & Productivity3.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        End If

        If Productivity4 >= -1 Then
            strSQL = strSQL & "Productivity4 = " & Productivity4.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        End If

        If Productivity5 >= -1 Then
            strSQL = strSQL & "Productivity5 = " & Productivity5.ToString & ","
        End If


        ' Scent is written as its integer 0 to 2 under the same range rule as StemStrength.
        If Scent >= FlowerScents.undetectable And Scent <= FlowerScents.unfavorable Then
            strSQL = strSQL & "Scent = " & CInt(Scent).ToString & ","
        End If


        ' Left cuts the trailing comma: with only VaseLife 12 accepted, the text is 'VaseLife =
        ' 12,' and the statement becomes UPDATE tblFlowers SET VaseLife = 12 WHERE FlowerId = n.
        ' If no field is accepted, Left gets a length of -1 and throws ArgumentException outside
        ' the Try, so the caller sees an exception rather than False.
        strSQL = "UPDATE tblFlowers SET " & Left(strSQL, Len(strSQL) - 1)

        strSQL = strSQL & " WHERE FlowerId = " & FlowerId.ToString

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            bln = True
        Catch ex As Exception
            bln = False
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return bln

    End Function

    ''' <summary>
    ''' Varieties from qryFlowers filtered by type and primary colour, where TypeId -1 means any
    ''' type and ColorId -100 means any colour; other negative colour ids are real filters.
    ''' WriteXMLFlowersTable calls this once per type and colour.
    ''' </summary>
    Public Function GetVarieties(ByVal TypeId As Integer, ByVal ColorId As Integer, ByVal sortBy As String, ByVal sortMode As String) As DataTable

        Dim strSQL As String

        If TypeId <> -1 Then
            strSQL = "SELECT * FROM qryFlowers WHERE TypeId = " & TypeId.ToString
            If ColorId <> -100 Then
                strSQL = strSQL & " AND PrimaryColorId = " & ColorId.ToString
            End If
        Else
            strSQL = "SELECT * FROM qryFlowers"
            If ColorId <> -100 Then
                strSQL = strSQL & " WHERE PrimaryColorId = " & ColorId.ToString
            End If
        End If

        ' sortBy is bracketed as a single column, and ToSortMode limits sortMode to ASC, DESC or
        ' nothing.
        strSQL = strSQL & " ORDER BY [" & EscapeBracketed(sortBy) & "] " & ToSortMode(sortMode)
        Return GetDataTable(strSQL)

    End Function


    ''' <summary>
    ''' Takes comma-separated type and colour id lists, each '-1' for no filter, and always filters
    ''' on Active.
    ''' </summary>
    Public Function GetVarieties(ByVal typeIds As String, ByVal colorIds As String,
        ByVal Active As Boolean,
       ByVal sortBy As String, ByVal sortMode As String) As DataTable

        Dim dt As New DataTable
        Dim strSQL As String
        Dim strWhere As String = ""

        ' The marker must be exactly '-1'; ' -1' is not equal to it and would instead be parsed by
        ' ToIdList as the id -1.
        If typeIds <> "-1" Then
            strWhere = " AND TypeId IN( " & ToIdList(typeIds) & ")"
        End If

        If colorIds <> "-1" Then

            strWhere = strWhere + " AND PrimaryColorId IN( " & ToIdList(colorIds) & ")"
        End If


        ' Convert.ToInt16 turns True into 1, whereas VB's CInt(True) is -1, so the test compares
        ' Active against 1 or 0.
        strSQL = "SELECT * FROM qryFlowers WHERE Active = " & CStr(Convert.ToInt16(Active))
        strSQL &= strWhere
        strSQL = strSQL & " ORDER BY [" & EscapeBracketed(sortBy) & "] " & ToSortMode(sortMode)

        dt = GetDataTable(strSQL)

        Return dt

    End Function

    ''' <summary>
    ''' Varieties of one type whose name contains SearchText. Apostrophes are doubled, but % and _
    ''' typed by the user still act as LIKE wildcards, and sortBy may carry a table prefix because
    ''' QuoteColumnName quotes each dotted part.
    ''' </summary>
    Public Function GetVarieties(ByVal TypeId As Integer, ByVal SearchText As String, ByVal sortBy As String, ByVal sortMode As String) As DataTable

        Dim strSQL As String

        strSQL = " SELECT * FROM qryFlowers WHERE "
        strSQL = strSQL & " TypeId = " & TypeId.ToString & " AND "

        strSQL = strSQL + " Variety LIKE '%" & Replace(SearchText, "'", "''") & "%'"
        strSQL = strSQL & " ORDER BY " & QuoteColumnName(sortBy) & " " & ToSortMode(sortMode)

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Same type and colour rules as the two-id GetVarieties, with TypeId -1 and ColorId -100
    ''' meaning no filter, plus Active = 1 in every branch.
    ''' </summary>
    Public Function GetActivatedFlowerVarieties(ByVal TypeId As Integer, ByVal ColorId As Integer, ByVal sortBy As String, ByVal sortMode As String) As DataTable

        Dim strSQL As String

        If TypeId <> -1 Then
            strSQL = "SELECT * FROM qryFlowers WHERE TypeId = " & TypeId.ToString
            If ColorId <> -100 Then
                strSQL = strSQL & " AND PrimaryColorId = " & ColorId.ToString
            End If
            strSQL = strSQL + " AND Active = 1"

        Else
            strSQL = "SELECT * FROM qryFlowers"
            If ColorId <> -100 Then
                strSQL = strSQL & " WHERE PrimaryColorId = " & ColorId.ToString & " AND Active = 1"
            Else
                strSQL = strSQL & " WHERE Active = 1"
            End If

        End If

        strSQL = strSQL & " ORDER BY [" & EscapeBracketed(sortBy) & "] " & ToSortMode(sortMode)
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Reads the qryFlowerVarietiesJALRIREN view, optionally for one type, with the same bracketed
    ''' sort handling as the other variety lists.
    ''' </summary>
    Public Function GetActivatedFlowerVarietiesJALRIREN(ByVal TypeId As Integer, ByVal sortBy As String, ByVal sortMode As String) As DataTable

        Dim strSQL As String

        ' TypeId -1 lists the varieties of every type.
        If TypeId <> -1 Then
            strSQL = "SELECT * FROM qryFlowerVarietiesJALRIREN WHERE TypeId = " & TypeId.ToString
            strSQL = strSQL & " ORDER BY [" & EscapeBracketed(sortBy) & "] " & ToSortMode(sortMode)
        Else
            strSQL = "SELECT * FROM qryFlowerVarietiesJALRIREN"
            strSQL = strSQL & " ORDER BY [" & EscapeBracketed(sortBy) & "] " & ToSortMode(sortMode)
        End If

        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Lists varieties with their type code as SerialFlor and their variety code as SerialVariedad,
    ''' filtered by Active and a name fragment, and also by type unless TypeId is -1.
    ''' </summary>
    Public Function GetActivatedFlowers(ByVal TypeId As Integer, ByVal FlowerSearchText As String, ByVal Active As Boolean, ByVal sortBy As String, ByVal sortMode As String) As DataTable

        Dim strSQL As String

        If TypeId <> -1 Then
            strSQL = "  SELECT qryFlowers.*,tblFlowerTypes.Code SerialFlor, tblFlowersCodes.Code SerialVariedad FROM qryFlowers "
            strSQL = strSQL & " LEFT JOIN tblFlowerTypes "
            strSQL = strSQL & " ON qryFlowers.TypeId=tblFlowerTypes.TypeId"
            strSQL = strSQL & " LEFT JOIN  tblFlowersCodes ON qryFlowers.FlowerId = tblFlowersCodes.FlowerId"
            ' Testing tblFlowersCodes.CodeTypeId = 1 in WHERE drops varieties with no code row of
            ' type 1, because their joined columns are NULL, so only varieties with such a code
            ' are listed.
            strSQL = strSQL & " WHERE tblFlowersCodes.CodeTypeId=1  AND "
            strSQL += IIf(Active, " qryFlowers.Active = 1", "qryFlowers.Active = 0")

            strSQL = strSQL & " AND Variety LIKE '%" & FlowerSearchText.Replace("'", "''") & "%'"
            strSQL = strSQL & " AND  TypeId = " & TypeId.ToString

        Else
            strSQL = "  SELECT qryFlowers.*,tblFlowerTypes.Code SerialFlor, tblFlowersCodes.Code SerialVariedad FROM qryFlowers "
            strSQL = strSQL & " LEFT JOIN tblFlowerTypes "
            strSQL = strSQL & " ON qryFlowers.TypeId=tblFlowerTypes.TypeId"
            strSQL = strSQL & " LEFT JOIN  tblFlowersCodes ON qryFlowers.FlowerId = tblFlowersCodes.FlowerId"
            strSQL = strSQL & " WHERE  tblFlowersCodes.CodeTypeId=1  AND "
            strSQL += IIf(Active, " qryFlowers.Active = 1", "qryFlowers.Active = 0")
            strSQL = strSQL & " AND Variety LIKE '%" & FlowerSearchText.Replace("'", "''") & "%'"
        End If


        strSQL = strSQL & " ORDER BY [" & EscapeBracketed(sortBy) & "] " & ToSortMode(sortMode)

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Non-discontinued varieties with the given Active flag, plus two columns from the database
    ''' function dbo.GetEntityCode for the variety and its type. The variety, type and colour
    ''' filters apply only to values above -1, so -1 or anything lower means no filter.
    ''' </summary>
    Public Function GetActivatedFlowers(ByVal TypeId As Integer, ByVal PrimaryColorId As Integer, ByVal VarietyId As Integer, ByVal Active As Boolean, ByVal sortBy As String, ByVal sortMode As String) As DataTable

        Dim strSQL As String = "  SELECT qryFlowers.*, "
        strSQL += " dbo.GetEntityCode('FlowerVariety', qryFlowers.FlowerId, 'GR', 'UK') AS FlowerVariety_GR_UK,  "
        strSQL += " dbo.GetEntityCode('FlowerType', qryFlowers.TypeId, 'GR', 'UK') AS FlowerType_GR_UK  "
        strSQL += " FROM qryFlowers "
        strSQL = strSQL + " WHERE Discontinued = 0 AND Active = "
        strSQL = strSQL + IIf(Active, "1", "0")

        If VarietyId > -1 Then
            strSQL = strSQL & " AND qryFlowers.FlowerId = " & VarietyId.ToString
        End If

        If TypeId > -1 Then
            strSQL = strSQL & " AND  qryFlowers.TypeId = " & TypeId.ToString
        End If

        If PrimaryColorId > -1 Then
            strSQL = strSQL & " AND  qryFlowers.PrimaryColorId = " & PrimaryColorId.ToString
        End If

        strSQL = strSQL & " ORDER BY [" & EscapeBracketed(sortBy) & "] " & ToSortMode(sortMode)

        Return GetDataTable(strSQL)

    End Function


    ''' <summary>
    ''' Works like the six-argument GetActivatedFlowers, but Active is nullable, with Nothing
    ''' meaning active and inactive alike, and VarietyIds is a comma list through ToIdList, where
    ''' '-1' means all.
    ''' </summary>
    Public Function GetFlowersByStatus(ByVal TypeId As Integer, ByVal PrimaryColorId As Integer, ByVal VarietyIds As String, ByVal Active? As Boolean, ByVal sortBy As String, ByVal sortMode As String) As DataTable

        Dim strSQL As String = "  SELECT qryFlowers.*, "
        strSQL += " dbo.GetEntityCode('FlowerVariety', qryFlowers.FlowerId, 'GR', 'UK') AS FlowerVariety_GR_UK,  "
        strSQL += " dbo.GetEntityCode('FlowerType', qryFlowers.TypeId, 'GR', 'UK') AS FlowerType_GR_UK  "
        strSQL += " FROM qryFlowers "
        strSQL = strSQL + " WHERE Discontinued = 0 "

        If Active IsNot Nothing Then
            strSQL = strSQL + "AND Active = "
            strSQL = strSQL + IIf(Active, "1", "0")
        End If

        If VarietyIds <> "-1" Then
            strSQL = strSQL & " AND qryFlowers.FlowerId IN (" & ToIdList(VarietyIds) & ")"
        End If

        If TypeId > -1 Then
            strSQL = strSQL & " AND  qryFlowers.TypeId = " & TypeId.ToString
        End If

        If PrimaryColorId > -1 Then
            strSQL = strSQL & " AND  qryFlowers.PrimaryColorId = " & PrimaryColorId.ToString
        End If

        strSQL = strSQL & " ORDER BY [" & EscapeBracketed(sortBy) & "] " & ToSortMode(sortMode)

        Return GetDataTable(strSQL)

    End Function


    ''' <summary>
    ''' All active grades; sortBy may carry a table prefix because QuoteColumnName brackets each
    ''' part.
    ''' </summary>
    Public Function GetActivatedFlowerGrades(ByVal sortBy As String, ByVal sortMode As String) As DataTable

        Dim strSQL As String

        strSQL = " SELECT * FROM tblFlowerGrades WHERE "
        strSQL = strSQL + " Active = 1 "
        strSQL = strSQL + " ORDER BY " & QuoteColumnName(sortBy) & " " & ToSortMode(sortMode)

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Same query as GetActivatedFlowerGrades; no type filter is applied.
    ''' </summary>
    Public Function GetGradesByType(ByVal sortBy As String, ByVal sortMode As String) As DataTable

        Dim strSQL As String

        strSQL = " SELECT * FROM tblFlowerGrades WHERE "
        strSQL = strSQL + " Active = 1 "
        strSQL = strSQL + " ORDER BY " & QuoteColumnName(sortBy) & " " & ToSortMode(sortMode)

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Active grades with only GradeId and Name.
    ''' </summary>
    Public Function GetGrades(ByVal sortBy As String, ByVal sortMode As String) As DataTable

        Dim strSQL As String

        strSQL = " SELECT GradeId, Name FROM tblFlowerGrades WHERE "
        strSQL = strSQL + " Active = 1 "
        strSQL = strSQL + " ORDER BY " & QuoteColumnName(sortBy) & " " & ToSortMode(sortMode)

        Return GetDataTable(strSQL)

    End Function


    ''' <summary>
    ''' Grades coupled to the given type, or to any type when flowerTypeId is '-1', with the grade
    ''' name returned as NameGrade. DISTINCT keeps a grade coupled to several types to a single row
    ''' when no type is chosen.
    ''' </summary>
    Public Function GetGradesFlowers(ByVal flowerTypeId As String) As DataTable

        Dim strSQL As String
        Dim strWhere As String = ""
        If flowerTypeId <> "-1" Then
            strWhere = strWhere + " WHERE tblFlowerTypes.TypeId =" + ToIdValue(flowerTypeId)
        End If

        strSQL = " SELECT DISTINCT tblFlowerTypesAndGrades.GradeId AS GradeId, tblFlowerGrades.Name AS NameGrade, tblFlowerGrades.Identifier FROM tblFlowerGrades "
        strSQL = strSQL + " INNER JOIN tblFlowerTypesAndGrades ON tblFlowerGrades.GradeId = tblFlowerTypesAndGrades.GradeId "
        strSQL = strSQL + " INNER JOIN tblFlowerTypes ON tblFlowerTypesAndGrades.TypeId = tblFlowerTypes.TypeId"
        strSQL = strSQL + strWhere + " ORDER BY tblFlowerGrades.Name"

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' One variety by FlowerId; an empty table means the id is unknown.
    ''' </summary>
    Public Function GetVariety(ByVal Id As Integer) As DataTable

        Dim strSQL As String

        strSQL = "Select * FROM qryFlowers WHERE FlowerId = " & Id.ToString
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Varieties for a comma list of ids, cleaned by ToIdList.
    ''' </summary>
    Public Function GetVarietys(ByVal Ids As String) As DataTable

        Dim strSQL As String

        strSQL = "Select * FROM qryFlowers WHERE FlowerId In (" & ToIdList(Ids) & ")"
        Return GetDataTable(strSQL)

    End Function


    ''' <summary>
    ''' Colours coupled to a type, or to any type when FlowerId is -1; the parameter holds a TypeId.
    ''' ColorId &gt;= 0 leaves out negative colour ids, and DISTINCT folds a colour shared by
    ''' several types into one row.
    ''' </summary>
    Public Function GetVarietyColors(ByVal FlowerId As Integer) As DataTable

        Dim strSQL As String

        strSQL = "Select DISTINCT ColorId, Color FROM qryFlowerTypesAndColors WHERE ColorId >= 0"
        If FlowerId <> -1 Then
            strSQL = strSQL + " And TypeId = " & FlowerId.ToString
        End If
        strSQL = strSQL + " ORDER BY Color"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Returns the trimmed variety name. An unknown id yields no rows, so Rows(0) throws rather
    ''' than returning an empty string.
    ''' </summary>
    Public Function GetVarietyName(ByVal Id As Integer) As String

        Dim strName As String = ""
        Dim strSQL As String
        Dim dt As DataTable

        strSQL = "Select Variety FROM tblFlowers WHERE FlowerId = " & Id.ToString
        dt = GetDataTable(strSQL)
        strName = CStr(dt.Rows(0)("Variety")).Trim
        dt.Dispose()
        Return strName

    End Function

#End Region

#Region "Use Types"

    ''' <summary>
    ''' Use types defined for one company, ordered by name.
    ''' </summary>
    Public Function GetFlowersUseTypes(ByVal CompanyId As Integer) As DataTable

        Dim strSQL As String

        strSQL = "Select * FROM tblFlowerUseTypes WHERE CompanyId=" & CompanyId.ToString
        strSQL = strSQL & " ORDER BY Name"

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Inserts only CompanyId and Name; unlike the type, colour and grade inserts, no id is taken
    ''' from GetNextId here.
    ''' </summary>
    Public Function InsertUseType(ByVal CompanyId As Integer, ByVal Name As String) As Boolean

        Dim strSQL As String
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As SqlCommand

        strSQL = "INSERT INTO tblFlowerUseTypes (CompanyId, Name) VALUES "
        strSQL = strSQL & "(" & CompanyId.ToString & ",'" & Name.Replace("'", "`") & "')"

        Try
            cn.Open()
            cmd = New SqlCommand(strSQL, cn)
            cmd.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the use type and its couplings to flower types in one transaction, so a failure in
    ''' either step leaves both tables as they were and returns False.
    ''' </summary>
    Public Function DeleteUseType(ByVal Id As Integer) As Boolean

        Dim strSQL As String
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim trans As SqlTransaction

        Try
            cn.Open()
            trans = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = trans

            strSQL = "DELETE FROM tblFlowerUseTypes WHERE UseId = " & Id.ToString
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            strSQL = "DELETE FROM tblFlowerTypesAndUses WHERE UseId = " & Id.ToString
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            trans.Commit()
            Return True

        Catch
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Renames a use type by UseId; an unknown id still returns True.
    ''' </summary>
    Public Function UpdateUseType(ByVal Id As Integer, ByVal Name As String) As Boolean

        Dim strSQL As String
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As SqlCommand

        strSQL = "UPDATE tblFlowerUseTypes SET Name = '" & Name.Replace("'", "`") & "'"
        strSQL = strSQL & " WHERE UseId = " & Id.ToString

        Try
            cn.Open()
            cmd = New SqlCommand(strSQL, cn)
            cmd.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Handles use types the way WriteXMLFlowerColors handles colours: with TypesAdded, the types
    ''' coupled to UseId go to FlowerTypesAdded.xml; otherwise all types not coupled to it go to
    ''' FlowerTypesNotAdded.xml. Unlike the other writers, it does not rebuild FlowersTable.xml.
    ''' </summary>
    Public Sub WriteXMLFlowerTypesAndUses(ByVal Path As String, ByVal UseId As Integer, ByVal TypesAdded As Boolean)

        Dim strSQL, fileName, Types As String
        Dim fs As FileStream
        Dim FlowerTypesDataAdapter As SqlDataAdapter
        Dim cn As New SqlConnection(ConnString)
        Dim ds As DataSet
        Dim dt As DataTable
        Dim dr As DataRow

        If TypesAdded Then
            strSQL = "SELECT TypeId, Flower "
            strSQL = strSQL & "FROM qryFlowerTypesAndUses "
            strSQL = strSQL & " WHERE UseId = " & UseId.ToString
            strSQL = strSQL & " ORDER BY Flower"
            fileName = Path & "/Flowers/FlowerTypesAdded.xml"
        Else
            dt = New DataTable
            strSQL = "SELECT TypeId, UseId FROM tblFlowerTypesAndUses WHERE UseId = " & UseId.ToString
            FlowerTypesDataAdapter = New SqlDataAdapter(strSQL, cn)
            FlowerTypesDataAdapter.Fill(dt)
            For Each dr In dt.Rows
                ' Types starts as Nothing and acts as an empty string, so a use with no couplings
                ' selects every type; couplings to types 2 and 5 give NOT IN (2,5) once Mid drops
                ' the trailing comma.
                Types = Types + CStr(dr("TypeId")) + ","
            Next

            If Types <> "" Then
                strSQL = "SELECT * FROM tblFlowerTypes WHERE TypeId "
                strSQL = strSQL & "NOT IN (" & Mid(Types, 1, Len(Types) - 1) & ")"
                strSQL = strSQL + "ORDER BY Name"
            Else
                strSQL = "SELECT * FROM tblFlowerTypes ORDER BY Name"
            End If

            fileName = Path & "/Flowers/FlowerTypesNotAdded.xml"
        End If

        FlowerTypesDataAdapter = New SqlDataAdapter(strSQL, cn)

        ds = New DataSet()
        FlowerTypesDataAdapter.Fill(ds, "tblFlowerTypes")

        fs = New FileStream(fileName, FileMode.Create, FileAccess.Write)
        ds.WriteXml(fs)
        fs.Close()
        ds.Dispose()
        FlowerTypesDataAdapter.Dispose()
        cn.Dispose()

    End Sub

#End Region

#Region "XML"

    ''' <summary>
    ''' Rebuilds FlowersTable.xml as a tree of flower, grades, colours and varieties for every type
    ''' in tblFlowerTypes. Names go into single-quoted attributes XML-escaped. Because the inserts in
    ''' this class swap apostrophes for backticks, names written through this class do not end an
    ''' attribute early. The whole file is written again on every call, and the other XML writers
    ''' call this method too.
    ''' </summary>
    Public Sub WriteXMLFlowersTable(ByVal Path As String)

        Dim strSQL As String
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr, drVariety As DataRow
        Dim reader As SqlDataReader
        Dim strXML As String
        Dim strFileName As String
        Dim dt1 As DataTable
        ' The type list is fetched on its own connection before the Try, so a failure there
        ' propagates before anything here is opened.
        Dim dtFlowers As DataTable = GetFlowers()
        Dim tw As StreamWriter

        Try
        cn.Open()
        ' One command on one connection serves both per-type queries, and each reader is closed
        ' before the next ExecuteReader, because a connection allows only one open reader unless
        ' MARS is enabled.
        cmd.Connection = cn
        cmd.CommandType = CommandType.Text

        strXML = "<?xml version='1.0'?>" & vbCrLf
        strXML = strXML & "<flowers>" & vbCrLf
        For Each dr In dtFlowers.Rows
            ' For each type the output is a <flower> holding <grades> with one empty <grade> per
            ' grade, then <colors> with one <color> per coupled colour, each wrapping the
            ' <varieties> of that type and colour.
            strXML = strXML + "<flower id='" & CStr(dr("TypeId")) & "' name='" & System.Security.SecurityElement.Escape(CStr(dr("Name")).Trim) & "'>" & vbCrLf
            strSQL = "SELECT GradeId, Grade FROM qryFlowerTypesAndGrades"
            strSQL = strSQL + " WHERE TypeId=" & CStr(dr("TypeId"))
            strSQL = strSQL + " ORDER BY Grade ASC"
            cmd.CommandText = strSQL
            reader = cmd.ExecuteReader()
            strXML = strXML + "<grades>" & vbCrLf
            Do While reader.Read
                strXML = strXML & "<grade id='" & CStr(reader("GradeId")) & "' name='" & System.Security.SecurityElement.Escape(CStr(reader("Grade")).Trim) & "'/>" & vbCrLf
            Loop
            strXML = strXML & "</grades>" & vbCrLf
            ' This reader must be closed before the colour query reuses cmd on the same
            ' connection.
            reader.Close()
            strSQL = "SELECT ColorId, Color FROM qryFlowerTypesAndColors"
            strSQL = strSQL + " WHERE TypeId=" & CStr(dr("TypeId"))
            strSQL = strSQL + " ORDER BY Color ASC"
            cmd.CommandText = strSQL
            reader = cmd.ExecuteReader()
            strXML = strXML + "<colors>" & vbCrLf
            Do While reader.Read
                strXML = strXML + "<color id='" & CStr(reader("ColorId")) & "' name='" & System.Security.SecurityElement.Escape(CStr(reader("Color")).Trim) & "'>" & vbCrLf
                ' GetVarieties opens its own connection through GetDataTable, which is why it can
                ' run while the colour reader is still open; the Object values from the row and
                ' the reader are converted to Integer on the call.
                dt1 = GetVarieties(dr("TypeId"), reader("ColorId"), "Variety", "ASC")
                strXML = strXML + "<varieties>" & vbCrLf
                For Each drVariety In dt1.Rows
                    strXML = strXML & "<variety id='" & CStr(drVariety("FlowerId")) & "' name='" & System.Security.SecurityElement.Escape(CStr(drVariety("Variety")).Trim) & "'/>" & vbCrLf
                Next
                strXML = strXML + "</varieties>" & vbCrLf
                strXML = strXML + "</color>" & vbCrLf
            Loop
            strXML = strXML & "</colors>" & vbCrLf
            reader.Close()
            strXML = strXML & vbTab & "</flower>" & vbCrLf

        Next
        strXML = strXML & "</flowers>"
        strSQL = ""

        strFileName = Path & "\Flowers\FlowersTable.xml"
        ' Passing False to StreamWriter overwrites the file instead of appending to it. This path
        ' uses backslashes where most writers here use forward slashes, and Windows accepts both.
        tw = New StreamWriter(strFileName, False)
        tw.Write(strXML)
        tw.Flush()
        Finally
            If tw IsNot Nothing Then tw.Close()
            ' Closing a reader that the loop already closed does nothing, so this only matters
            ' when an exception left one open.
            If reader IsNot Nothing Then reader.Close()
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Sub

#End Region

#Region "Colors"

    ''' <summary>
    ''' Adds a colour under the next ColorId, taken outside the Try so that its errors propagate;
    ''' names get the same apostrophe-to-backtick swap as type names.
    ''' </summary>
    Public Function InsertColor(ByVal Name As String) As Boolean

        Dim blStatus As Boolean
        Dim idNumber As Integer
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As SqlCommand
        Dim strSQL As String

        idNumber = GetNextId("tblFlowerColors", "ColorId")
        strSQL = "INSERT INTO tblFlowerColors (ColorId, Name) VALUES "
        strSQL = strSQL & "(" & idNumber.ToString & ", '" & Name.Replace("'", "`") & "')"

        Try
            cn.Open()
            cmd = New SqlCommand(strSQL, cn)
            cmd.ExecuteNonQuery()
            blStatus = True

        Catch
            blStatus = False
        Finally
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try
        Return blStatus

    End Function


    ''' <summary>
    ''' Deletes only the tblFlowerColors row, without a transaction. Couplings in
    ''' tblFlowerTypesAndColors are left as they are; DeleteFlowerColors removes those per type.
    ''' </summary>
    Public Function DeleteColor(ByVal Id As Integer) As Boolean

        Dim strSQL As String
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim blStatus As Boolean

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            strSQL = "DELETE FROM tblFlowerColors WHERE ColorId = " & Id.ToString
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            blStatus = True

        Catch
            blStatus = False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

        Return blStatus

    End Function

    ''' <summary>
    ''' Renames a colour by ColorId; an unknown id still returns True.
    ''' </summary>
    Public Function UpdateColor(ByVal Id As Integer, ByVal Name As String) As Boolean

        Dim strSQL As String
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As SqlCommand

        strSQL = "UPDATE tblFlowerColors SET Name = '" & Name.Replace("'", "`") & "'"
        strSQL = strSQL & " WHERE ColorId = " & Id.ToString

        Try
            cn.Open()
            cmd = New SqlCommand(strSQL, cn)
            cmd.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns as a table the same coupled-colour query that WriteXMLFlowerColors writes out when
    ''' ColorsAdded is set.
    ''' </summary>
    Public Function GetFlowerColorsAdded(ByVal FlowerId As Integer) As DataTable

        Dim strSQL As String

        strSQL = "SELECT tblFlowerColors.ColorId, tblFlowerColors.Name "
        strSQL = strSQL & "FROM tblFlowerColors, tblFlowerTypesAndColors WHERE "
        strSQL = strSQL & "tblFlowerTypesAndColors.TypeId = " & FlowerId.ToString
        strSQL = strSQL & " AND tblFlowerColors.ColorId = tblFlowerTypesAndColors.ColorId"
        strSQL = strSQL & " ORDER BY tblFlowerColors.Name"
        Return GetDataTable(strSQL)

    End Function


    ''' <summary>
    ''' Builds the NOT IN list from the type's couplings just as WriteXMLFlowerColors does and
    ''' returns the colours left over; with no couplings it returns every colour.
    ''' </summary>
    Public Function GetFlowerColorsNotAdded(ByVal FlowerId As Integer) As DataTable

        Dim Colors As String
        Dim dr As DataRow
        Dim strSQL As String
        Dim cn As New SqlConnection(ConnString)
        Dim FlowerColorsDataAdapter As SqlDataAdapter
        Dim dt As New DataTable

        strSQL = "SELECT TypeId, ColorId FROM tblFlowerTypesAndColors WHERE TypeId = " & FlowerId.ToString
        FlowerColorsDataAdapter = New SqlDataAdapter(strSQL, cn)
        ' The connection is closed when passed in, so Fill opens and closes it by itself.
        FlowerColorsDataAdapter.Fill(dt)

        For Each dr In dt.Rows
            Colors = Colors + CStr(dr("ColorId")) + ","
        Next

        If Colors <> "" Then
            strSQL = "SELECT * FROM tblFlowerColors WHERE ColorId "
            strSQL = strSQL & "NOT IN (" & Mid(Colors, 1, Len(Colors) - 1) & ")"
            strSQL = strSQL + "ORDER BY Name"
        Else
            strSQL = "SELECT * FROM tblFlowerColors ORDER BY Name"
        End If

        dt = GetDataTable(strSQL)
        Return dt

    End Function

    ''' <summary>
    ''' Couples each id of a comma list to the type, one INSERT per id on a single connection and
    ''' without a transaction. Each failing insert, such as one for an id that does not parse, is
    ''' swallowed so the rest still run, and the result is True unless opening the connection fails.
    ''' </summary>
    Public Function InsertFlowerColors(ByVal FlowerId As Integer, ByVal Colors As String) As Boolean

        Dim blStatus As Boolean
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim strSQL As String
        Dim Color() As String
        Dim idc As Integer

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            ' An empty or Nothing Colors skips the loop and still returns True.
            If Colors <> "" Then
                Color = Colors.Split(",")
                For idc = 0 To Color.Length
                    Try
                        strSQL = "INSERT INTO tblFlowerTypesAndColors (TypeId, ColorId) VALUES "
                        strSQL = strSQL + "(" & FlowerId.ToString & "," & ToIdValue(Color(idc)) & ")"
                        cmd.CommandText = strSQL
                        cmd.ExecuteNonQuery()
                    Catch
                    End Try
                Next
            End If
            blStatus = True

        Catch ex As Exception
            blStatus = False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

        Return blStatus

    End Function

    ''' <summary>
    ''' Returns the names of the colours that could not be uncoupled because a variety of the type
    ''' still uses them as primary colour. Each delete runs on its own, with no transaction. If an
    ''' id does not parse or a query fails, the loop stops and the exception is rethrown, and
    ''' deletes already done stay in place.
    ''' </summary>
    Public Function DeleteFlowerColors(ByVal FlowerTypeId As Integer, ByVal ColorIds As String) As List(Of String)

        Dim Colors() As String
        Dim idc As Integer
        Dim strSQL As String
        Dim ColorNames As New List(Of String)
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand()

        Try
            cn.Open()

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            If Not String.IsNullOrEmpty(ColorIds) Then
                Colors = ColorIds.Split(",")
                For Each ColorId As String In Colors
                    ' Int32.Parse accepts surrounding spaces, so '3, 7' yields both ids.
                    idc = Int32.Parse(ColorId)
                    strSQL = "SELECT * FROM qryFlowers WHERE TypeId = " & FlowerTypeId.ToString
                    strSQL = strSQL & " AND PrimaryColorId = " & idc.ToString
                    cmd.CommandText = strSQL
                    ' ExecuteScalar returns the first column of the first row, or Nothing when no
                    ' variety matches; VB compares Nothing as equal to 0, so a colour not used as
                    ' a primary colour takes the delete branch.
                    If cmd.ExecuteScalar = 0 Then
                        strSQL = "  DELETE FROM tblFlowerTypesAndColors "
                        strSQL = strSQL & " WHERE TypeId = " & FlowerTypeId.ToString
                        strSQL = strSQL & " AND ColorId = " & idc.ToString

                        cmd.CommandText = strSQL
                        cmd.ExecuteNonQuery()
                    Else
                        strSQL = "SELECT Name FROM tblFlowerColors "
                        strSQL = strSQL + "WHERE ColorId = " & idc.ToString
                        cmd.CommandText = strSQL
                        ' A colour still in use is reported by its trimmed name, and its coupling
                        ' is kept.
                        Dim ColorName = cmd.ExecuteScalar.ToString.Trim()
                        ColorNames.Add(ColorName)
                    End If

                Next
            End If

        Catch ex As Exception
            Throw
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

        Return ColorNames

    End Function

    ''' <summary>
    ''' Returns all dumping reasons, or Nothing when the query fails, so callers must test for
    ''' Nothing.
    ''' </summary>
    Public Function GetDumpingReasons() As DataTable

        Dim strSQL As String
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            strSQL = "SELECT * FROM tblFlowerDumpingReasons"
            Return GetDataTable(strSQL)

        Catch ex As Exception
            Return Nothing

        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    Public Function GetDumpingUsedReasons(value As String) As DataTable
        Dim dataTable As New DataTable()

        Using cnx As New SqlConnection(ConnString)
            Using cmd As New SqlCommand("GetFlowerDumpingReasonsByModule", cnx)
                Using dataAdapter As New SqlDataAdapter(cmd)
                    ' The command type only has to be set before Fill, which is when the adapter
                    ' runs the command.
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Module", value)
                    dataAdapter.Fill(dataTable)
                End Using
            End Using
        End Using

        Return dataTable
    End Function

    ''' <summary>
    ''' Looks up one exact cost row by season, type, colour, grade, variety, vendor and company,
    ''' where VarietyId -1 matches rows whose VarietyId is NULL. Unlike the five-argument overload,
    ''' there is no season fallback, and a missing row returns -1 rather than 0, so a stored cost of
    ''' 0 stays distinguishable.
    ''' </summary>
    Public Function GetFlowerCost(ByVal CompanyId As Integer, ByVal FlowerId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal VarietyId As Integer, ByVal VendorId As Integer, ByVal SeasonId As Integer) As Single

        Dim cost As Single = 0
        Dim dt As New DataTable
        Dim strSQL As String

        strSQL = "Select Cost FROM tblFlowerCost WHERE SeasonId = " & SeasonId.ToString
        strSQL = strSQL + " And TypeId = " & FlowerId.ToString
        strSQL = strSQL + " And ColorId = " & ColorId.ToString
        strSQL = strSQL + " And GradeId = " & GradeId.ToString
        If VarietyId = -1 Then
            strSQL = strSQL + "And VarietyId Is NULL"
        Else
            strSQL = strSQL + " And VarietyId = " & VarietyId.ToString
        End If

        strSQL = strSQL + " And VendorId = " & VendorId.ToString

        strSQL = strSQL + " And CompanyId = " & CompanyId.ToString

        dt = GetDataTable(strSQL)

        If dt.Rows.Count > 0 Then
            cost = CSng(dt.Rows(0)("Cost"))
        Else
            cost = -1
        End If

        Return cost

    End Function

    ''' <summary>
    ''' Replaces the cost row for the full key of season, type, colour, grade, variety, vendor and
    ''' company in one transaction. VarietyId -1 stands for the NULL variety in both the delete and
    ''' the insert, and the new row is inserted whatever the cost, 0 included, unlike the
    ''' six-argument overload.
    ''' </summary>
    Public Function InsertFlowerCost(ByVal CompanyId As Integer, ByVal SeasonId As Integer, ByVal FlowerId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal Cost As Single, ByVal VarietyId As Integer?, ByVal VendorId As Integer) As Boolean

        Dim blStatus As Boolean
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim trans As SqlTransaction
        Dim strSQL As String
        Try

            cn.Open()

            trans = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            cmd.Transaction = trans


            strSQL = "DELETE FROM tblFlowerCost WHERE SeasonId = " & SeasonId.ToString
            strSQL = strSQL + " And TypeId = " & FlowerId.ToString
            strSQL = strSQL + " And ColorId = " & ColorId.ToString
            strSQL = strSQL + " And GradeId = " & GradeId.ToString

            If VarietyId = -1 Then
                strSQL = strSQL + " And VarietyId Is NULL "
            Else
                strSQL = strSQL + " And VarietyId = " & VarietyId.ToString
            End If

            strSQL = strSQL + " And VendorId = " & VendorId.ToString

            strSQL = strSQL + " And CompanyId = " & CompanyId.ToString
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            strSQL = "INSERT INTO tblFlowerCost (CompanyId,SeasonId,TypeId,GradeId,ColorId,Cost,VarietyId,VendorId) VALUES "
            strSQL = strSQL & "(" & CompanyId.ToString
            strSQL = strSQL & "," & SeasonId.ToString & "," & FlowerId.ToString
            strSQL = strSQL & "," & GradeId.ToString & "," & ColorId.ToString & "," & Cost.ToString(System.Globalization.CultureInfo.InvariantCulture)

            If VarietyId = -1 Then
                strSQL = strSQL & ",NULL"
            Else
                strSQL = strSQL & "," & VarietyId.ToString
            End If
            strSQL = strSQL + "," & VendorId.ToString & ")"
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            trans.Commit()
            Return True

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Coupled colours of one type, narrowed to a comma list of colour ids unless ColorIds is '-2';
    ''' this overload uses '-2', not '-1', as its marker for no filter.
    ''' </summary>
    Public Function GetFlowerColors(ByVal TypeId As Integer, ByVal ColorIds As String) As DataTable

        Dim strSQL As String

        strSQL = "Select * FROM qryFlowerTypesAndColors WHERE TypeId = " & TypeId.ToString
        If ColorIds <> "-2" Then
            strSQL = strSQL + " And ColorId In (" & ToIdList(ColorIds) & ")"
        End If
        strSQL = strSQL + " ORDER BY Color"
        Return GetDataTable(strSQL)


    End Function

    ''' <summary>
    ''' Returns the trimmed type name, or an empty string on any failure; an unknown TypeId makes
    ''' ExecuteScalar return Nothing, and the exception from ToString lands in the Catch.
    ''' </summary>
    Public Function GetFlowerTypeCompleteName(ByVal TypeId As Integer) As String
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim strSQL As String


        Dim cnAux As New SqlConnection(ConnString)
        Dim cmdAux As New SqlCommand

        Dim Type As String

        Try
            cnAux.Open()

            cmdAux.Connection = cnAux
            cmdAux.CommandType = CommandType.Text

            strSQL = " Select Name FROM tblFlowerTypes WHERE TypeId = " & TypeId.ToString
            cmdAux.CommandText = strSQL
            Type = cmdAux.ExecuteScalar.ToString.Trim

        Catch ex As Exception
            Type = ""
        Finally
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
            cnAux.Close()
            cnAux.Dispose()
            cmdAux.Dispose()
        End Try

        Return Type

    End Function

    ''' <summary>
    ''' Joins the type, grade, colour and variety names with single spaces and leaves out any that
    ''' is exactly '-', so Rose, 60cm, - and Alba give 'Rose 60cm Alba'. All four ids must exist: a
    ''' missing row throws on ToString, and the whole result becomes an empty string.
    ''' </summary>
    Public Function GetFlowerCompleteName(ByVal TypeId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal VarietyId As Integer) As String
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim strSQL As String


        Dim cnAux As New SqlConnection(ConnString)
        Dim cmdAux As New SqlCommand

        Dim Type, Grade, Colorr, Variety As String
        Dim CompleteName As String

        Try
            cnAux.Open()

            cmdAux.Connection = cnAux
            cmdAux.CommandType = CommandType.Text

            strSQL = " Select Name FROM tblFlowerTypes WHERE TypeId = " & TypeId.ToString
            cmdAux.CommandText = strSQL
            Type = cmdAux.ExecuteScalar.ToString.Trim
            If Type <> "-" Then
                CompleteName = Type
            End If

            strSQL = " Select Name FROM tblFlowerGrades WHERE GradeId = " & GradeId.ToString
            cmdAux.CommandText = strSQL
            Grade = cmdAux.ExecuteScalar.ToString.Trim
            ' If the type name itself was '-', CompleteName is still Nothing here, and the result
            ' starts with a space, as in ' 60cm Alba'.
            If Grade <> "-" Then
                CompleteName = CompleteName & " " & Grade
            End If

            strSQL = " Select Name FROM tblFlowerColors WHERE ColorId = " & ColorId.ToString
            cmdAux.CommandText = strSQL
            Colorr = cmdAux.ExecuteScalar.ToString.Trim
            If Colorr <> "-" Then
                CompleteName = CompleteName & " " & Colorr
            End If

            strSQL = " Select Variety FROM tblFlowers WHERE FlowerId = " & VarietyId.ToString
            cmdAux.CommandText = strSQL
            Variety = cmdAux.ExecuteScalar.ToString.Trim
            If Variety <> "-" Then
                CompleteName = CompleteName & " " & Variety
            End If

        Catch ex As Exception
            CompleteName = ""
        Finally
            cnAux.Close()
            cnAux.Dispose()
            cmdAux.Dispose()
        End Try

        Return CompleteName

    End Function

    ''' <summary>
    ''' Returns one row per code type of every standard for the colour: the stored code where one
    ''' exists, otherwise a placeholder with NULL FlowerColorCodeId and NULL Code.
    ''' SaveFlowerColorCodes later uses that NULL id to choose INSERT over UPDATE.
    ''' </summary>
    Public Function GetFlowerColorCodes(ByVal FlowerColorId As Integer) As DataTable

        Dim strSQL As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim dt2 As DataTable

        'Traer los que están registrados en la BD
        strSQL = " Select tblStandards.StandardId, tblStandards.Code As StandardCode, tblStandards.Name As StandardName, "
        strSQL = strSQL & " tblCodeTypes.CodeTypeId, tblCodeTypes.Code As CodeTypeCode, tblCodeTypes.Name As CodeTypeName, "
        strSQL = strSQL & " tblFlowerColorsCodes.FlowerColorCodeId, tblFlowerColorsCodes.FlowerColorId, tblFlowerColorsCodes.Code "
        strSQL = strSQL & " FROM tblStandards INNER JOIN tblCodeTypes On "
        strSQL = strSQL & " tblStandards.StandardId = tblCodeTypes.StandardId LEFT OUTER JOIN tblFlowerColorsCodes On "
        strSQL = strSQL & " tblCodeTypes.CodeTypeId = tblFlowerColorsCodes.CodeTypeId "
        ' Filtering the outer-joined table in WHERE keeps only the code types that have a stored
        ' code for this colour.
        strSQL = strSQL & " WHERE tblFlowerColorsCodes.FlowerColorId = " & FlowerColorId.ToString
        dt = GetDataTable(strSQL)

        'Traer todos los standards y sus code types
        strSQL = " Select tblStandards.StandardId, tblStandards.Code As StandardCode, tblStandards.Name As StandardName, "
        strSQL = strSQL & " tblCodeTypes.CodeTypeId, tblCodeTypes.Code As CodeTypeCode, tblCodeTypes.Name As CodeTypeName, "
        ' The placeholder query returns the same column names, with the colour id as a constant,
        ' so that ImportRow can copy its rows into dt.
        strSQL = strSQL & " NULL As FlowerColorCodeId, " & FlowerColorId.ToString & " As FlowerColorId, CAST(NULL As Varchar) As Code "
        strSQL = strSQL & " FROM tblStandards INNER JOIN tblCodeTypes On "
        strSQL = strSQL & " tblStandards.StandardId = tblCodeTypes.StandardId "
        dt2 = GetDataTable(strSQL)


        'Agregarles los que se tienen registrados o solutions de codes
        For Each dr In dt2.Rows
            ' A placeholder is added only for code types missing from dt. With code types 1, 2 and
            ' 3 and a stored code for 2, the result is the stored row for 2 plus placeholders for
            ' 1 and 3.
            If (dt.Select("CodeTypeId = " & dr("CodeTypeId").ToString).Length = 0) Then
                dt.ImportRow(dr)
            End If
        Next

        Return dt

    End Function

    ''' <summary>
    ''' Writes back a table shaped like the one GetFlowerColorCodes returns: rows with a NULL
    ''' FlowerColorCodeId are inserted, and the rest update their row by id. Every row is sent,
    ''' placeholders included, with no transaction, so rows saved before a failure stay saved and
    ''' the exception reaches the caller.
    ''' </summary>
    Public Sub SaveFlowerColorCodes(ByVal dtFlowerColorCodes As DataTable)

        Dim dr As DataRow
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        ' Open sits before the Try, so a failed open throws straight out.
        cn.Open()

        cmd.Connection = cn

        Try

            For Each dr In dtFlowerColorCodes.Rows
                If dr("FlowerColorCodeId") Is DBNull.Value Then
                    ' Code goes through DataManagerCommon.FormatSQLString, while the ids are
                    ' pasted as their ToString text.
                    cmd.CommandText = "INSERT INTO tblFlowerColorsCodes (FlowerColorId, CodeTypeId, Code) " & _
                        "VALUES (" & dr("FlowerColorId").ToString _
                        & "," & dr("CodeTypeId").ToString _
                        & "," & DataManagerCommon.FormatSQLString(dr("Code")) & ")"
                Else
                    cmd.CommandText = "UPDATE tblFlowerColorsCodes Set FlowerColorId = " & dr("FlowerColorId").ToString _
                        & ",CodeTypeId = " & dr("CodeTypeId").ToString _
                        & ",Code = " & DataManagerCommon.FormatSQLString(dr("Code")) & " WHERE FlowerColorCodeId = " & dr("FlowerColorCodeId").ToString
                End If
                cmd.ExecuteNonQuery()
            Next
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Applies the merge of GetFlowerColorCodes to type codes: stored rows first, then a
    ''' placeholder with NULL FlowerTypeCodeId for each code type the type lacks.
    ''' </summary>
    Public Function GetFlowerTypeCodes(ByVal FlowerTypeId As Integer) As DataTable

        Dim strSQL As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim dt2 As DataTable

        'Traer los que están registrados en la BD
        strSQL = " Select tblStandards.StandardId, tblStandards.Code As StandardCode, tblStandards.Name As StandardName, "
        strSQL = strSQL & " tblCodeTypes.CodeTypeId, tblCodeTypes.Code As CodeTypeCode, tblCodeTypes.Name As CodeTypeName, "
        strSQL = strSQL & " tblFlowerTypesCodes.FlowerTypeCodeId, tblFlowerTypesCodes.FlowerTypeId, tblFlowerTypesCodes.Code "
        strSQL = strSQL & " FROM tblStandards INNER JOIN tblCodeTypes On "
        strSQL = strSQL & " tblStandards.StandardId = tblCodeTypes.StandardId LEFT OUTER JOIN tblFlowerTypesCodes On "
        strSQL = strSQL & " tblCodeTypes.CodeTypeId = tblFlowerTypesCodes.CodeTypeId "
        strSQL = strSQL & " WHERE tblFlowerTypesCodes.FlowerTypeId = " & FlowerTypeId.ToString
        dt = GetDataTable(strSQL)

        'Traer todos los standards y sus code types
        strSQL = " Select tblStandards.StandardId, tblStandards.Code As StandardCode, tblStandards.Name As StandardName, "
        strSQL = strSQL & " tblCodeTypes.CodeTypeId, tblCodeTypes.Code As CodeTypeCode, tblCodeTypes.Name As CodeTypeName, "
        strSQL = strSQL & " NULL As FlowerTypeCodeId, " & FlowerTypeId.ToString & " As FlowerTypeId, CAST(NULL As Varchar) As Code "
        strSQL = strSQL & " FROM tblStandards INNER JOIN tblCodeTypes On "
        strSQL = strSQL & " tblStandards.StandardId = tblCodeTypes.StandardId "
        dt2 = GetDataTable(strSQL)


        'Agregarles los que se tienen registrados o solutions de codes
        For Each dr In dt2.Rows
            If (dt.Select("CodeTypeId = " & dr("CodeTypeId").ToString).Length = 0) Then
                dt.ImportRow(dr)
            End If
        Next

        Return dt

    End Function

    ''' <summary>
    ''' Inserts rows whose FlowerTypeCodeId is NULL and updates the rest, one statement per row and
    ''' without a transaction, just as SaveFlowerColorCodes does.
    ''' </summary>
    Public Sub SaveFlowerTypeCodes(ByVal dtFlowerTypeCodes As DataTable)

        Dim dr As DataRow
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        cn.Open()

        cmd.Connection = cn

        Try

            For Each dr In dtFlowerTypeCodes.Rows
                If dr("FlowerTypeCodeId") Is DBNull.Value Then
                    cmd.CommandText = "INSERT INTO tblFlowerTypesCodes (FlowerTypeId, CodeTypeId, Code) " & _
                        "VALUES (" & dr("FlowerTypeId").ToString _
                        & "," & dr("CodeTypeId").ToString _
                        & "," & DataManagerCommon.FormatSQLString(dr("Code")) & ")"
                Else
                    cmd.CommandText = "UPDATE tblFlowerTypesCodes Set FlowerTypeId = " & dr("FlowerTypeId").ToString _
                        & ",CodeTypeId = " & dr("CodeTypeId").ToString _
                        & ",Code = " & DataManagerCommon.FormatSQLString(dr("Code")) & " WHERE FlowerTypeCodeId = " & dr("FlowerTypeCodeId").ToString
                End If
                cmd.ExecuteNonQuery()
            Next
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Applies the same merge to grade codes, with a placeholder holding NULL FlowerGradeCodeId for
    ''' each code type the grade lacks.
    ''' </summary>
    Public Function GetFlowerGradeCodes(ByVal FlowerGradeId As Integer) As DataTable

        Dim strSQL As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim dt2 As DataTable

        'Traer los que están registrados en la BD
        strSQL = " Select tblStandards.StandardId, tblStandards.Code As StandardCode, tblStandards.Name As StandardName, "
        strSQL = strSQL & " tblCodeTypes.CodeTypeId, tblCodeTypes.Code As CodeTypeCode, tblCodeTypes.Name As CodeTypeName, "
        strSQL = strSQL & " tblFlowerGradesCodes.FlowerGradeCodeId, tblFlowerGradesCodes.FlowerGradeId, tblFlowerGradesCodes.Code "
        strSQL = strSQL & " FROM tblStandards INNER JOIN tblCodeTypes On "
        strSQL = strSQL & " tblStandards.StandardId = tblCodeTypes.StandardId LEFT OUTER JOIN tblFlowerGradesCodes On "
        strSQL = strSQL & " tblCodeTypes.CodeTypeId = tblFlowerGradesCodes.CodeTypeId "
        strSQL = strSQL & " WHERE tblFlowerGradesCodes.FlowerGradeId = " & FlowerGradeId.ToString
        dt = GetDataTable(strSQL)

        'Traer todos los standards y sus code types
        strSQL = " Select tblStandards.StandardId, tblStandards.Code As StandardCode, tblStandards.Name As StandardName, "
        strSQL = strSQL & " tblCodeTypes.CodeTypeId, tblCodeTypes.Code As CodeTypeCode, tblCodeTypes.Name As CodeTypeName, "
        strSQL = strSQL & " NULL As FlowerGradeCodeId, " & FlowerGradeId.ToString & " As FlowerGradeId, CAST(NULL As Varchar) As Code "
        strSQL = strSQL & " FROM tblStandards INNER JOIN tblCodeTypes On "
        strSQL = strSQL & " tblStandards.StandardId = tblCodeTypes.StandardId "
        dt2 = GetDataTable(strSQL)


        'Agregarles los que se tienen registrados o solutions de codes
        For Each dr In dt2.Rows
            If (dt.Select("CodeTypeId = " & dr("CodeTypeId").ToString).Length = 0) Then
                dt.ImportRow(dr)
            End If
        Next

        Return dt

    End Function

    ''' <summary>
    ''' Inserts or updates grade codes row by row, choosing by whether FlowerGradeCodeId is NULL,
    ''' with no transaction.
    ''' </summary>
    Public Sub SaveFlowerGradeCodes(ByVal dtFlowerGradeCodes As DataTable)

        Dim dr As DataRow
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        cn.Open()

        cmd.Connection = cn

        Try

            For Each dr In dtFlowerGradeCodes.Rows
                If dr("FlowerGradeCodeId") Is DBNull.Value Then
                    cmd.CommandText = "INSERT INTO tblFlowerGradesCodes (FlowerGradeId, CodeTypeId, Code) " & _
                        "VALUES (" & dr("FlowerGradeId").ToString _
                        & "," & dr("CodeTypeId").ToString _
                        & "," & DataManagerCommon.FormatSQLString(dr("Code")) & ")"
                Else
                    cmd.CommandText = "UPDATE tblFlowerGradesCodes Set FlowerGradeId = " & dr("FlowerGradeId").ToString _
                        & ",CodeTypeId = " & dr("CodeTypeId").ToString _
                        & ",Code = " & DataManagerCommon.FormatSQLString(dr("Code")) & " WHERE FlowerGradeCodeId = " & dr("FlowerGradeCodeId").ToString
                End If
                cmd.ExecuteNonQuery()
            Next
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same merge to variety codes keyed by FlowerId; stored codes of CodeTypeId 1 are
    ''' the ones GetActivatedFlowers shows as SerialVariedad.
    ''' </summary>
    Public Function GetFlowerCodes(ByVal FlowerVarietyId As Integer) As DataTable

        Dim strSQL As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim dt2 As DataTable

        'Traer los que están registrados en la BD
        strSQL = " Select tblStandards.StandardId, tblStandards.Code As StandardCode, tblStandards.Name As StandardName, "
        strSQL = strSQL & " tblCodeTypes.CodeTypeId, tblCodeTypes.Code As CodeTypeCode, tblCodeTypes.Name As CodeTypeName, "
        strSQL = strSQL & " tblFlowersCodes.FlowerCodeId, tblFlowersCodes.FlowerId, tblFlowersCodes.Code "
        strSQL = strSQL & " FROM tblStandards INNER JOIN tblCodeTypes On "
        strSQL = strSQL & " tblStandards.StandardId = tblCodeTypes.StandardId LEFT OUTER JOIN tblFlowersCodes On "
        strSQL = strSQL & " tblCodeTypes.CodeTypeId = tblFlowersCodes.CodeTypeId "
        strSQL = strSQL & " WHERE tblFlowersCodes.FlowerId = " & FlowerVarietyId.ToString
        dt = GetDataTable(strSQL)

        'Traer todos los standards y sus code types
        strSQL = " Select tblStandards.StandardId, tblStandards.Code As StandardCode, tblStandards.Name As StandardName, "
        strSQL = strSQL & " tblCodeTypes.CodeTypeId, tblCodeTypes.Code As CodeTypeCode, tblCodeTypes.Name As CodeTypeName, "
        strSQL = strSQL & " NULL As FlowerCodeId, " & FlowerVarietyId.ToString & " As FlowerId, CAST(NULL As Varchar) As Code "
        strSQL = strSQL & " FROM tblStandards INNER JOIN tblCodeTypes On "
        strSQL = strSQL & " tblStandards.StandardId = tblCodeTypes.StandardId "
        dt2 = GetDataTable(strSQL)


        'Agregarles los que se tienen registrados o solutions de codes
        For Each dr In dt2.Rows
            If (dt.Select("CodeTypeId = " & dr("CodeTypeId").ToString).Length = 0) Then
                dt.ImportRow(dr)
            End If
        Next

        Return dt

    End Function

    ''' <summary>
    ''' Inserts or updates variety codes row by row, choosing by whether FlowerCodeId is NULL, with
    ''' no transaction.
    ''' </summary>
    Public Sub SaveFlowerCodes(ByVal dtFlowerCodes As DataTable)

        Dim dr As DataRow
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        cn.Open()

        cmd.Connection = cn

        Try

            For Each dr In dtFlowerCodes.Rows
                If dr("FlowerCodeId") Is DBNull.Value Then
                    cmd.CommandText = "INSERT INTO tblFlowersCodes (FlowerId, CodeTypeId, Code) " & _
                        "VALUES (" & dr("FlowerId").ToString _
                        & "," & dr("CodeTypeId").ToString _
                        & "," & DataManagerCommon.FormatSQLString(dr("Code")) & ")"
                Else
                    cmd.CommandText = "UPDATE tblFlowersCodes Set FlowerId = " & dr("FlowerId").ToString _
                        & ",CodeTypeId = " & dr("CodeTypeId").ToString _
                        & ",Code = " & DataManagerCommon.FormatSQLString(dr("Code")) & " WHERE FlowerCodeId = " & dr("FlowerCodeId").ToString
                End If
                cmd.ExecuteNonQuery()
            Next
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Adds a display column Name made of the trimmed variety followed by the trimmed primary
    ''' colour in brackets, so Alba with White gives 'Alba [White]'.
    ''' </summary>
    Public Function GetFlowersAndColorsDataTable() As DataTable

        Dim strSQL As String

        strSQL = "Select *, RTRIM(Variety) + ' [' + RTRIM(PrimaryColor) + ']' AS Name " & _
                  " FROM dbo.qryFlowers ORDER BY Variety ASC"

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Same display column, limited to active or to inactive varieties.
    ''' </summary>
    Public Function GetFlowersAndColorsDataTable(ByVal Active As Boolean) As DataTable

        Dim strSQL As String
        Dim strWhere As String

        If Active = True Then
            strWhere = " WHERE Active=1 "
        Else
            strWhere = " WHERE Active=0 "
        End If


        strSQL = "SELECT *, RTRIM(Variety) + ' [' + RTRIM(PrimaryColor) + ']' AS Name " & _
                  " FROM dbo.qryFlowers" + strWhere + "ORDER BY Variety ASC"

        Return GetDataTable(strSQL)

    End Function



    ''' <summary>
    ''' Returns the type row, or an empty table for an unknown TypeId.
    ''' </summary>
    Public Function GetFlowerTypesByTypeId(ByVal TypeId As Integer) As DataTable

        Dim strSQL As String

        strSQL = "SELECT * FROM tblFlowerTypes WHERE TypeId = " & TypeId.ToString
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Sets Active = 1 through the qryFlowers view. The id is text checked by ToIdValue, and any
    ''' failure is rethrown.
    ''' </summary>
    Public Sub ActivateFlowerVarietyIssue(ByVal FlowerId As String)

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand()

        ' Open sits before the Try, so a failed open throws from here directly.
        cn.Open()


        Try
            cmd.Connection = cn
            cmd.CommandText = " UPDATE qryFlowers SET Active = 1 WHERE FlowerId = " & ToIdValue(FlowerId)
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sets Active = 0 the same way, again through the qryFlowers view.
    ''' </summary>
    Public Sub InactivateFlowerVarietyIssue(ByVal FlowerId As String)

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand()

        cn.Open()

        Try

            cmd.Connection = cn
            cmd.CommandText = " UPDATE qryFlowers SET Active = 0 " _
                                & " WHERE FlowerId = " & ToIdValue(FlowerId)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sets Active = 1 on one type; the text id goes through ToIdValue.
    ''' </summary>
    Public Sub ActivateFlowerType(ByVal FlowerTypeId As String)

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand()

        cn.Open()


        Try
            cmd.Connection = cn
            cmd.CommandText = " UPDATE tblFlowerTypes SET Active = 1 " _
                                & " WHERE TypeId = " & ToIdValue(FlowerTypeId)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Deactivates a type only when none of its varieties is active; the argument is used as a
    ''' TypeId in both statements. Otherwise it returns without any change and without signalling
    ''' it.
    ''' </summary>
    Public Sub InactivateFlowerType(ByVal FlowerVarietyId As String)

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand()

        cn.Open()

        Try
            cmd.Connection = cn

            cmd.CommandText = "Select isnull(count(FlowerId),0) from qryFlowers " _
                                & " WHERE TypeId = " & ToIdValue(FlowerVarietyId) _
                                & " AND Active = 1 "
            Dim count As Integer = CInt(cmd.ExecuteScalar())
            If count = 0 Then
                cmd.CommandText = " UPDATE tblFlowerTypes SET Active = 0 " _
                                & " WHERE TypeId = " & ToIdValue(FlowerVarietyId)
                cmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Buscar Costos enel LP de Flowers
    ''' </summary>
    Public Function GetFlowerCostProductRequest(ByVal FlowerTypeId As Integer, ByVal FlowerColorId As Integer, ByVal FlowerGradeId As Integer, ByVal FlowerVarietyId As Integer, ByVal VendorId As Integer) As Decimal

        ' Looks up a cost by type, colour, grade, variety and vendor, where -1 for variety or
        ' vendor matches NULL; company and season are not part of the key.
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim strSQL As String
        Dim cost As Decimal = 0D

        Try

            cn.Open()
            cmd.Connection = cn

            strSQL = "SELECT Cost FROM tblFlowerCost WHERE "
            strSQL = strSQL + " TypeId = " & FlowerTypeId.ToString
            strSQL = strSQL + " AND ColorId = " & FlowerColorId.ToString
            strSQL = strSQL + " AND GradeId = " & FlowerGradeId.ToString


            If FlowerVarietyId <> -1 Then
                strSQL = strSQL & " AND VarietyId = " & FlowerVarietyId.ToString
            Else
                strSQL = strSQL & "AND VarietyId IS NULL"
            End If

            If VendorId <> -1 Then
                strSQL = strSQL & " AND VendorId = " & VendorId.ToString
            Else
                strSQL = strSQL & " AND VendorId IS NULL"
            End If

            cmd.CommandText = strSQL

            ' Each ExecuteScalar call runs the query again, so this branch costs up to three round
            ' trips. ExecuteScalar yields Nothing for no row and DBNull for a NULL cost, and both
            ' lead to the fallback.
            If cmd.ExecuteScalar() IsNot Nothing AndAlso Not cmd.ExecuteScalar.Equals(DBNull.Value) Then

                cost = Decimal.Parse(cmd.ExecuteScalar())

            Else

                ' The fallback matches on type alone and takes the first row the server returns;
                ' there is no ORDER BY, so the query does not fix which of the type's costs is
                ' used.
                cmd.CommandText = "SELECT Cost FROM tblFlowerCost WHERE TypeId = " & FlowerTypeId.ToString

                If cmd.ExecuteScalar() IsNot Nothing AndAlso Not cmd.ExecuteScalar().Equals(DBNull.Value) Then

                    cost = CDec(cmd.ExecuteScalar())

                Else
                    cost = 0D

                End If

            End If

        Catch ex As Exception
            ' Any error, a parse failure included, returns 0, which callers cannot tell apart from
            ' a missing cost.
            cost = 0D
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

        Return cost

    End Function

    ''' <summary>
    ''' Grades of a type joined to the type's varieties, one row per grade and variety pair. Type
    ''' must be a whole number; an empty Grade or Variety drops that filter, and any other value
    ''' goes through ToIdValue.
    ''' </summary>
    Public Function GetFlowerPerTypeAndVarietyDt(ByVal Type As String, ByVal Variety As String, ByVal Grade As String) As DataTable
        Dim strSQL As String

        strSQL = "  SELECT qryFlowerTypesAndGrades.TypeId, qryFlowerTypesAndGrades.GradeId, qryFlowerTypesAndGrades.Type, qryFlowerTypesAndGrades.Grade, " & _
                    " qryFlowers.FlowerId, qryFlowers.Variety, qryFlowerTypesAndGrades.ModifiedBy, qryFlowerTypesAndGrades.DateModified, " & _
                    " qryFlowerTypesAndGrades.CreatedBy, qryFlowerTypesAndGrades.CreationDate, qryFlowerTypesAndGrades.GlobalPermission, " & _
                    " qryFlowerTypesAndGrades.OwnerCompanyId, qryFlowerTypesAndGrades.ForeignId " & _
                    " FROM qryFlowerTypesAndGrades LEFT OUTER JOIN  qryFlowers ON qryFlowerTypesAndGrades.TypeId = qryFlowers.TypeId "
        strSQL = strSQL & " WHERE dbo.qryFlowerTypesAndGrades.TypeId = " & ToIdValue(Type)
        strSQL = strSQL + If(Grade.ToString = "", "", "  AND dbo.qryFlowerTypesAndGrades.GradeId = " & ToIdValue(Grade))
        ' When a variety is chosen, filtering qryFlowers in WHERE removes the grade rows that
        ' found no variety in the outer join.
        strSQL = strSQL + If(Variety.ToString = "", "", " AND dbo.qryFlowers.FlowerId = " & ToIdValue(Variety))


        Dim dt As DataTable = GetDataTable(strSQL)

        Return (dt)

    End Function

    ''' <summary>
    ''' Grades coupled to a type, with both names; an empty Grade lists them all, and any other
    ''' value must parse as a whole number.
    ''' </summary>
    Public Function GetFlowerPerTypeAndGradeDt(ByVal Type As String, ByVal Grade As String) As DataTable
        Dim strSQL As String

        strSQL = "  SELECT tblFlowerGrades.GradeId, tblFlowerGrades.Name as Grade, tblFlowerTypes.TypeId, tblFlowerTypes.Name AS Type "
        strSQL = strSQL & " FROM tblFlowerGrades INNER JOIN "
        strSQL = strSQL & " tblFlowerTypesAndGrades ON tblFlowerGrades.GradeId = tblFlowerTypesAndGrades.GradeId INNER JOIN "
        strSQL = strSQL & " tblFlowerTypes ON tblFlowerTypesAndGrades.TypeId = tblFlowerTypes.TypeId "

        strSQL = strSQL & " WHERE tblFlowerTypes.TypeId = " & ToIdValue(Type)
        strSQL = strSQL + If(Grade.ToString = "", "", "  AND tblFlowerGrades.GradeId= " & ToIdValue(Grade))


        Return GetDataTable(strSQL)



    End Function

    ''' <summary>
    ''' All columns of the varieties of a type, optionally narrowed to one variety, ordered by name.
    ''' </summary>
    Public Function GetActiveFlowerPerTypeAndVariety(ByVal Type As String, ByVal Variety As String) As DataTable

        Dim strSQL As String

        strSQL = "  SELECT * FROM qryFlowers "
        strSQL = strSQL & " WHERE TypeId = " & ToIdValue(Type)
        strSQL = strSQL + If(Variety.ToString = "", "", " AND FlowerId = " & ToIdValue(Variety))
        strSQL = strSQL & " ORDER BY Variety ASC"

        Dim dt As DataTable = GetDataTable(strSQL)

        Return (dt)

    End Function

    ''' <summary>
    ''' Calls the stored procedure GetActiveFlowerPerTypeAndVariety with UnitsOfPacking and the type
    ''' and variety ids. The ids stay strings, so AddWithValue sends them as nvarchar and the server
    ''' converts them.
    ''' </summary>
    Public Function GetActiveFlowerPerTypeAndVariety(ByVal Type As String, ByVal Variety As String, ByVal UnitsOfPacking As Integer) As DataTable

        Dim dt As New DataTable()
        Using cnx As New SqlConnection(ConnString)
            Using cmd As New SqlCommand("GetActiveFlowerPerTypeAndVariety", cnx)
                Using dataAdapter As New SqlDataAdapter(cmd)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@UnitsOfPacking", UnitsOfPacking)
                    cmd.Parameters.AddWithValue("@TypeId", Type)
                    cmd.Parameters.AddWithValue("@FlowerId", Variety)

                    dataAdapter.Fill(dt)
                End Using
            End Using
        End Using

        Return dt
    End Function

    ''' <summary>
    ''' Every active variety with all view columns, ordered by name.
    ''' </summary>
    Public Function GetActiveFlowerVarieties() As DataTable

        Dim strSQL As String

        strSQL = "  SELECT * FROM qryFlowers "
        strSQL = strSQL + " WHERE Active = 1 "
        strSQL = strSQL & " ORDER BY Variety ASC"

        Dim dt As DataTable = GetDataTable(strSQL)

        Return (dt)

    End Function

    ''' <summary>
    ''' Active price level matrices, ordered by name.
    ''' </summary>
    Public Function GetPriceLevelMatrices() As DataTable

        Dim strSQL As String = "SELECT * FROM tblPriceLevelMatrices WHERE IsActive = 1 ORDER BY Name ASC"
        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Values start at 1, so the default 0 of an unassigned action matches none of them.
    ''' </summary>
    Public Enum action
        add = 1
        delete = 2
        update = 3
    End Enum

    ''' <summary>
    ''' All columns of the non-generic types, where GetNonGenericFlowerTypes returns only the
    ''' aliased name and the id.
    ''' </summary>
    Public Function GetFlowersNotGenerics() As DataTable

        Dim strSQL As String

        strSQL = "SELECT * FROM tblFlowerTypes WHERE IsGenericType=0 ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Non-generic colours coupled to one type; the argument holds a TypeId.
    ''' </summary>
    Public Function GetFlowerNotColorGenerics(ByVal FlowerId As Integer) As DataTable

        Dim strSQL As String

        strSQL = "SELECT * FROM qryFlowerTypesAndColors WHERE TypeId = " & FlowerId.ToString

        strSQL = strSQL + " AND IsGenericColor = 0"
        strSQL = strSQL + " ORDER BY Color"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' UpdateTechnicalSpecifications stores a scent only when it lies between undetectable and
    ''' unfavorable, so any other number cast to this enum leaves the Scent column unchanged.
    ''' </summary>
    Public Enum FlowerScents
        undetectable = 0
        favorable = 1
        unfavorable = 2
    End Enum

    ''' <summary>
    ''' The same range rule applies to StemStrength: only weak to strong is written, and any other
    ''' value skips the column.
    ''' </summary>
    Public Enum StemStrengths
        weak = 0
        medium = 1
        strong = 2
    End Enum

    ''' <summary>
    ''' Colours of the chosen generic kind coupled to any of the listed types, or to any type for
    ''' '-1'. The parentheses in DISTINCT(ColorId) do not limit DISTINCT to one column; it applies
    ''' to the ColorId and Color pair.
    ''' </summary>
    Public Function GetFlowerColorGenerics(ByVal typeIds As String, ByVal IsGenericColor As Boolean) As DataTable

        Dim strSQL As String
        Dim strWhere As String = ""

        If typeIds <> "-1" Then
            strWhere = " AND TypeId IN(" & ToIdList(typeIds) & ")"
        End If

        strSQL = "SELECT DISTINCT(ColorId), Color FROM qryFlowerTypesAndColors WHERE IsGenericColor = " & CStr(Convert.ToInt16(IsGenericColor))
        strSQL &= strWhere
        strSQL = strSQL & " ORDER BY Color"

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Returns the type's Identifier as a Guid, or Guid.Empty when the row is missing, the value is
    ''' NULL or not a GUID, or the query fails. A missing row makes ExecuteScalar return Nothing and
    ''' ToString throw, and a NULL gives an empty string that Guid.Parse rejects.
    ''' </summary>
    Public Function GetIdentifierFlowerTypeById(ByVal TypeId As Integer) As Guid

        Dim strSQL As String
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim identifier As String
        Dim identifierFlowerType As Guid = Guid.Empty

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            strSQL = "SELECT Identifier FROM tblFlowerTypes WHERE TypeId = " & TypeId.ToString
            cmd.CommandText = strSQL
            identifier = cmd.ExecuteScalar().ToString()

            identifierFlowerType = Guid.Parse(identifier)

        Catch ex As Exception
            identifierFlowerType = Guid.Empty
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

        Return identifierFlowerType

    End Function

    ''' <summary>
    ''' Same lookup and Guid.Empty results as GetIdentifierFlowerTypeById, for colours.
    ''' </summary>
    Public Function GetIdentifierFlowerColorById(ByVal ColorId As Integer) As Guid

        Dim strSQL As String
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim identifier As String
        Dim identifierFlowerColor As Guid = Guid.Empty

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            strSQL = "SELECT Identifier FROM tblFlowerColors WHERE ColorId = " & ColorId.ToString
            cmd.CommandText = strSQL
            identifier = cmd.ExecuteScalar().ToString()

            identifierFlowerColor = Guid.Parse(identifier)

        Catch ex As Exception
            identifierFlowerColor = Guid.Empty
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

        Return identifierFlowerColor

    End Function


    ''' <summary>
    ''' Lists each type with at least one variety in tblPlantingAreas rows that have no RemovingDate
    ''' and _Level 2, with its code and its family's Identifier. The inner GROUP BY reduces those
    ''' rows to distinct varieties and the outer one to one row per type, and the inner joins drop
    ''' types without a family row.
    ''' </summary>
    Public Function GetFlowersApplicationParametrization() As DataTable

        Dim strSQL As String
        strSQL = "  SELECT TF.TypeId AS TypeId, TF.Name AS NameFlower, TF.Code, FF.Identifier FROM "
        strSQL = strSQL & " (SELECT FlowerVarietyID FROM  tblPlantingAreas WHERE RemovingDate IS NULL AND _Level = 2  GROUP BY FlowerVarietyID) tmp "
        strSQL = strSQL & " INNER JOIN tblFlowers AS F ON tmp.FlowerVarietyID = F.FlowerId "
        strSQL = strSQL & " INNER JOIN tblFlowerTypes AS TF ON F.TypeId = TF.TypeId "
        strSQL = strSQL & " INNER JOIN tblFlowerFamilies AS FF ON FF.FlowerFamilyId = TF.FlowerFamilyId "
        strSQL = strSQL & " GROUP BY TF.TypeId,TF.Name,TF.Code, TF.FlowerFamilyId, FF.Identifier "
        strSQL = strSQL & " ORDER BY NameFlower "

        Return GetDataTable(strSQL)


    End Function

    ''' <summary>
    ''' All varieties of a type, ordered by name; the argument holds a TypeId.
    ''' </summary>
    Public Function GetVarietyApplicationParametrization(ByVal FlowerId As Integer) As DataTable

        Dim strSQL As String
        strSQL = "  SELECT FlowerId, Variety "
        strSQL = strSQL & " FROM tblFlowers AS VF "
        strSQL = strSQL & " WHERE VF.TypeId =" & FlowerId.ToString
        strSQL = strSQL & " ORDER BY Variety ASC "

        Return GetDataTable(strSQL)


    End Function

    ''' <summary>
    ''' Varieties of one type found in those same planting rows (no RemovingDate, _Level 2), each
    ''' listed once.
    ''' </summary>
    Public Function GetVarietiesPlanted(ByVal FlowerId As Integer) As DataTable

        Dim strSQL As String
        strSQL = " SELECT TF.TypeId As TypeId,tmp.FlowerVarietyID As FlowerId,F.Variety As Variety FROM "
        strSQL = strSQL & " (SELECT FlowerVarietyID FROM  tblPlantingAreas WHERE RemovingDate Is NULL And _Level = 2  GROUP BY FlowerVarietyID) tmp "
        strSQL = strSQL & "  INNER Join tblFlowers AS F ON tmp.FlowerVarietyID = F.FlowerId "
        strSQL = strSQL & "  INNER Join tblFlowerTypes AS TF ON F.TypeId = TF.TypeId "
        strSQL = strSQL & " WHERE TF.TypeId = " & FlowerId.ToString
        strSQL = strSQL & " GROUP BY TF.TypeId, tmp.FlowerVarietyID, F.Variety "
        strSQL = strSQL & " ORDER BY Variety "

        Return GetDataTable(strSQL)


    End Function

    ''' <summary>
    ''' Active application types, ordered by name.
    ''' </summary>
    Public Function GetApplicationParametrization() As DataTable

        Dim strSQL As String
        strSQL = "  SELECT TypeApplicationID, TypeApplicationName "
        strSQL = strSQL & " FROM tblFarmTypeApplications WHERE ACtive = 1 ORDER BY TypeApplicationName "

        Return GetDataTable(strSQL)


    End Function

    ''' <summary>
    ''' Farm processes linked to one application type through tblFarmTypeApplications.
    ''' </summary>
    Public Function GetFarmProcess(ByVal ApplicationId As Integer) As DataTable

        Dim strSQL As String
        strSQL = "  SELECT PR.FarmProcessID AS ProcessId, FarmProcessName "
        strSQL = strSQL & " FROM tblFarmTypeApplications AS AP "
        strSQL = strSQL & " INNER JOIN FarmProcess AS PR ON AP.FarmProcessId = PR.FarmProcessId "
        strSQL = strSQL & " WHERE TypeApplicationID = " & ApplicationId.ToString

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Land areas at _level 1 with no parent and no _Deleted mark, ordered by name.
    ''' </summary>
    Public Function GetBlocks() As DataTable

        Dim strSQL As String
        strSQL = " SELECT LandAreaId, Name FROM tblLandAreas WHERE _level = 1 AND  _Deleted IS NULL AND _ParentId IS NULL ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Every farm process, with no filter and no ordering.
    ''' </summary>
    Public Function GetMonitoring() As DataTable

        Dim strSQL As String
        strSQL = " SELECT FarmProcessID, FarmProcessName FROM FarmProcess "
        Return GetDataTable(strSQL)
    End Function

End Class

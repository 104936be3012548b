Imports JalriNo.Tools.String
Imports System.Data.OleDb

Namespace Data
''' <summary>
''' Shared helpers that build Visual FoxPro SQL text from .NET values and run it through the
''' VFPOLEDB provider against free tables. The connection's Data Source is a folder, and each .dbf
''' file in that folder is addressed as a table by its name without the extension.
''' </summary>
Public Class FoxproTools

    ''' <summary>
    ''' Maps a .NET type code to a FoxPro column type for CREATE TABLE. Strings use MaxLength when
    ''' it is positive and 250 otherwise, so a DataColumn with the default MaxLength of -1 becomes
    ''' C(250) and one with 40 becomes C(40). Decimal, Double and Single all become N(20,8), and any
    ''' type code not listed, integers included, falls to I.
    ''' </summary>
    Public Shared Function GetFoxproDataType(ByVal ColumnDataType As System.TypeCode, Optional ByVal MaxLength As Integer = -1) As String
        Select Case ColumnDataType
            Case TypeCode.Char
                Return "C(1)"
            Case TypeCode.String
                Return "C(" & IIf(MaxLength > 0, MaxLength, 250).ToString & ")"
            Case TypeCode.Decimal, TypeCode.Double, TypeCode.Single
                Return "N(20,8)"
            Case TypeCode.DateTime
                Return "T"
            Case TypeCode.Boolean
                Return "L"
            Case TypeCode.Object
                ' Object columns cannot be mapped, so table creation stops here before any CREATE
                ' TABLE is sent.
                Throw New Exception("Foxpro does not allow 'Object' data type.")
            Case Else
                Return "I"
        End Select
    End Function

    ''' <summary>
    ''' Turns one value into a FoxPro literal for an INSERT statement. Nothing and DBNull become
    ''' NULL before any conversion. Otherwise the value is first converted to the column's type, so
    ''' a value that cannot be converted throws from Convert.ChangeType.
    ''' </summary>
    Public Shared Function FormatToFoxpro(ByVal Value As Object, ByVal ColumnDataType As System.TypeCode) As String
        If Value Is Nothing Then Return "NULL"
        If Value Is DBNull.Value Then Return "NULL"
        Value = Convert.ChangeType(Value, ColumnDataType)
        Select Case ColumnDataType
            Case TypeCode.String, TypeCode.Char
                ' Single quotes are spliced out through CHR(39): O'Brien becomes 'O' + CHR(39) +
                ' 'Brien', which FoxPro concatenates back into the original text.
                Return "'" & Value.ToString.Replace("'", "' + CHR(39) + '") & "'"
            Case TypeCode.DateTime
                ' Dates become a strict {MM/dd/yyyy} literal formatted with the invariant culture,
                ' so the time part is dropped and regional settings cannot change the field order.
                Return "{" & CType(Value, Date).ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "}"
            Case TypeCode.Boolean
                If Value = True Then Return ".T." Else Return ".F."
            Case TypeCode.Decimal
                ' Decimals are written with four decimal places and a dot, so 2.5 gives 2.5000.
                ' Double and Single values take the Case Else path instead and keep their
                ' invariant string form.
                Return CDec(Value).ToString("#0.0000", Globalization.CultureInfo.InvariantCulture)
            Case TypeCode.Object
                Throw New Exception("Foxpro does not allow 'Object' data type.")
            Case Else
                Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>
    ''' Recreates a free table from a DataTable. It deletes the target file (and the
    ''' FileNameReplaced file when given), sends one CREATE TABLE built from the columns, then sends
    ''' one INSERT per row. Finally it renames the new file to FileNameReplaced if that name was
    ''' supplied.
    ''' </summary>
    Public Shared Sub CreateFoxproDBFreeTable(ByVal Data As DataTable, ByVal Directory As String, ByVal FileName As String, Optional ByVal FileNameReplaced As String = Nothing)
        Dim fileSalida As String = ""
        Dim sSQL As String = ""
        Dim sCampos As String = ""
        Dim sValores As String = ""
        Dim oCommand As New OleDbCommand

        If Not System.IO.Directory.Exists(Directory) Then
            Throw New Exception("Foxpro directory data source does not exist. " & Directory.ToString)
        End If

        ' Because the Data Source is the folder, the CREATE TABLE and INSERT commands below
        ' resolve the table name as a file inside Directory.
        oCommand.Connection = New OleDbConnection("Provider=VFPOLEDB.1;Data Source=" & Directory & ";")
        oCommand.Connection.Open()

        fileSalida = Directory & "\" & FileName

        ' Removing any old file first lets CREATE TABLE write a fresh table under the same name.
        If System.IO.File.Exists(fileSalida) Then
            System.IO.File.Delete(fileSalida)
        End If

        ' Deleted up front because the rename at the end throws if a file with this name already
        ' exists.
        If FileNameReplaced IsNot Nothing Then
            If System.IO.File.Exists(Directory & "\" & FileNameReplaced) Then
                System.IO.File.Delete(Directory & "\" & FileNameReplaced)
            End If
        End If

        Try

            If Not Data Is Nothing Then

                ' The table name is FileName with ".dbf" removed, so orders.dbf gives orders; the
                ' removal is case-sensitive.
                sSQL = " CREATE TABLE " & FileName.Replace(".dbf", "") & " ("

                For Each col As DataColumn In Data.Columns
                    ' Column names are cut to their first 10 characters, the longest field name a
                    ' free table accepts, so source columns must already differ within those first
                    ' 10 characters.
                    sCampos += StringTools.CutString(col.ColumnName, 10) + " "
                    sCampos &= GetFoxproDataType(Type.GetTypeCode(col.DataType), col.MaxLength)
                    sCampos &= ","
                Next
                ' Drops the trailing comma left by the loop.
                sCampos = sCampos.Substring(0, sCampos.Length - 1)
                sSQL &= sCampos & ") "
                oCommand.CommandText = sSQL
                oCommand.ExecuteNonQuery()

                ' The INSERT has no column list, so values are written in Data.Columns order,
                ' which matches the column order of the CREATE TABLE above.
                For Each D As DataRow In Data.Rows
                    sSQL = ""
                    sValores = ""

                    For Each col As DataColumn In Data.Columns
                        sValores &= FormatToFoxpro(D(col), Type.GetTypeCode(col.DataType)) & ","
                    Next
                    sValores = sValores.Substring(0, sValores.Length - 1)
                    ' Line breaks inside values become spaces so each INSERT stays on one line of
                    ' command text. CRLF is replaced before lone CR and LF, so a pair becomes one
                    ' space, not two.
                    sValores = Replace(sValores, vbCrLf, " ")
                    sValores = Replace(sValores, vbCr, " ")
                    sValores = Replace(sValores, vbLf, " ")

                    sSQL = "  INSERT INTO " & FileName.Replace(".dbf", "")
                    sSQL &= " VALUES (" & sValores & ")"
                    sSQL = sSQL.Replace(vbCrLf, " ")

                    oCommand.CommandText = sSQL
                    oCommand.ExecuteNonQuery()

                Next

            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs whether or not a command failed, so the connection and command are released
            ' before the method ends or the exception leaves.
            oCommand.Connection.Close()
            oCommand.Connection.Dispose()
            oCommand.Dispose()
        End Try

        Dim FileOrdered As System.IO.FileInfo = New System.IO.FileInfo(Directory & "\" & FileName)
        ' Runs after the connection is closed and gives the table file its final name
        ' FileNameReplaced in the same folder.
        If FileNameReplaced IsNot Nothing Then My.Computer.FileSystem.RenameFile(FileOrdered.FullName, FileNameReplaced)

    End Sub

    ''' <summary>
    ''' Reads a free table with SELECT * grouped by seven fixed field names, so the table must
    ''' contain comercia, sopo, item, flor, variedad, ccod and tipcaja. The connection is never
    ''' opened here, because OleDbDataAdapter.Fill opens a closed connection itself and closes it
    ''' again afterwards.
    ''' </summary>
    Public Shared Function GetFoxproDBFreeTableGroupBy(ByVal Directory As String, ByVal FileName As String) As DataTable
        Dim oCommand As New OleDbCommand
        Dim oDA As New OleDb.OleDbDataAdapter
        Dim FoxproData As New DataTable
        Dim fileSalida As String = ""

        If Not System.IO.Directory.Exists(Directory) Then
            Throw New Exception("Foxpro data source does not exist.")
        End If

        ' The existence check uses FileName as given, including its extension, while the query
        ' uses the name without ".dbf".
        fileSalida = Directory & "\" & FileName

        If Not System.IO.File.Exists(fileSalida) Then
            Throw New Exception("Foxpro file does not exist.")
        End If

        Dim TableName = FileName.Replace(".dbf", "")
        oCommand.Connection = New OleDbConnection("Provider=VFPOLEDB.1;Data Source=" & Directory & ";")

        oCommand.CommandText = "SELECT * FROM [" & TableName & "] GROUP BY  comercia, sopo, item, flor, variedad, ccod, tipcaja "
        Try
            oDA.SelectCommand = oCommand
            oDA.Fill(FoxproData)
        Catch ex As Exception
            Throw ex
        Finally
            oCommand.Connection.Close()
            oCommand.Connection.Dispose()
            oCommand.Dispose()
        End Try

        Return FoxproData
    End Function

    ''' <summary>
    ''' Returns every row of the free table FileName in Directory, using the same checks, connection
    ''' string and Fill pattern as the grouped reader.
    ''' </summary>
    Public Shared Function GetFoxproDBFreeTable(ByVal Directory As String, ByVal FileName As String) As DataTable
        Dim oCommand As New OleDbCommand
        Dim oDA As New OleDb.OleDbDataAdapter
        Dim FoxproData As New DataTable
        Dim fileSalida As String = ""

        If Not System.IO.Directory.Exists(Directory) Then
            Throw New Exception("Foxpro data source does not exist.")
        End If

        fileSalida = Directory & "\" & FileName

        If Not System.IO.File.Exists(fileSalida) Then
            Throw New Exception("Foxpro file does not exist.")
        End If

        Dim TableName = FileName.Replace(".dbf", "")
        oCommand.Connection = New OleDbConnection("Provider=VFPOLEDB.1;Data Source=" & Directory & ";")

        oCommand.CommandText = "SELECT * FROM [" & TableName & "]"

        Try
            oDA.SelectCommand = oCommand
            oDA.Fill(FoxproData)
        Catch ex As Exception
            Throw ex
        Finally
            oCommand.Connection.Close()
            oCommand.Connection.Dispose()
            oCommand.Dispose()
        End Try

        Return FoxproData
    End Function

    ''' <summary>
    ''' Counts the distinct combinations of eight fixed fields by grouping on them and returning how
    ''' many grouped rows come back; an empty table gives 0.
    ''' </summary>
    Public Shared Function GetCountLinesFoxproDBFreeTable(ByVal Directory As String, ByVal FileName As String) As Integer
        Dim oCommand As New OleDbCommand
        Dim oDA As New OleDb.OleDbDataAdapter
        Dim FoxproData As New DataTable
        Dim fileSalida As String = ""

        If Not System.IO.Directory.Exists(Directory) Then
            Throw New Exception("Foxpro data source does not exist.")
        End If

        fileSalida = Directory & "\" & FileName

        If Not System.IO.File.Exists(fileSalida) Then
            Throw New Exception("Foxpro file does not exist.")
        End If

        Dim TableName = FileName.Replace(".dbf", "")
        oCommand.Connection = New OleDbConnection("Provider=VFPOLEDB.1;Data Source=" & Directory & ";")
        Dim SQLString As String = "SELECT comercia, item, flor, variedad, ccod, tipcaja, vuelo, sopo FROM [" & TableName & "] GROUP BY comercia, item, flor, variedad, ccod, tipcaja, vuelo, sopo"
        oCommand.CommandText = SQLString

        Try
            oDA.SelectCommand = oCommand
            oDA.Fill(FoxproData)
        Catch ex As Exception
            GetCountLinesFoxproDBFreeTable = 0
            Throw ex
        Finally
            oCommand.Connection.Close()
            oCommand.Connection.Dispose()
            oCommand.Dispose()
        End Try

        Return FoxproData.Rows.Count
    End Function

    ''' <summary>
    ''' Runs a caller-supplied query against the folder. FileName is used only to check that the
    ''' file exists, so the query must name its own tables.
    ''' </summary>
    Public Shared Function GetFoxproDBFreeTable(ByVal SQLString As String, ByVal Directory As String, ByVal FileName As String) As DataTable
        Dim oCommand As New OleDbCommand
        Dim oDA As New OleDb.OleDbDataAdapter
        Dim FoxproData As New DataTable
        Dim fileSalida As String = ""

        If Not System.IO.Directory.Exists(Directory) Then
            Throw New Exception("Foxpro data source does not exist.")
        End If

        fileSalida = Directory & "\" & FileName

        If Not System.IO.File.Exists(fileSalida) Then
            Throw New Exception("Foxpro file does not exist.")
        End If

        oCommand.Connection = New OleDbConnection("Provider=VFPOLEDB.1;Data Source=" & Directory & ";")
        oCommand.CommandText = SQLString

        Try
            oDA.SelectCommand = oCommand
            oDA.Fill(FoxproData)
        Catch ex As Exception
            Throw ex
        Finally
            oCommand.Connection.Close()
            oCommand.Connection.Dispose()
            oCommand.Dispose()
        End Try

        Return FoxproData
    End Function

End Class
End Namespace

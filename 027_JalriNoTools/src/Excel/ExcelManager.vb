Imports System.IO
Imports System.Text
Imports System.Data

Namespace Excel
''' <summary>
''' Shared readers that load CSV and Excel files into DataTables through the Jet or ACE OLE DB
''' providers, plus a CSV text writer and a tab-to-comma file copier.
''' </summary>
Public Class ExcelManager

    ''' <summary>
    ''' For text files the provider treats the folder as the database and each file as a table. That
    ''' is why Data Source is the file's directory and the query selects from the bare file name,
    ''' such as [data.csv]. HDR=YES makes the first line the column names. Jet is used unless x64 is
    ''' True, and HasTabDelimiter only takes effect on the ACE path.
    ''' </summary>
    Public Shared Function ReadCSVFile(ByVal FileName As String, Optional ByVal x64 As Boolean = False, Optional ByVal HasTabDelimiter As Boolean = False) As DataTable
        Dim dtData As DataTable = New DataTable()
        Dim strCnString As String
        If Not x64 Then
            strCnString = String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties=""text;HDR=YES;FMT=Delimited""", System.IO.Path.GetDirectoryName(FileName))
        Else
            If HasTabDelimiter Then
                strCnString = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties='Text;Excel 12.0; HDR=YES;FMT=TabDelimited'", System.IO.Path.GetDirectoryName(FileName))
            Else
                strCnString = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""text;Excel 12.0; HDR=YES;FMT=Delimited""", System.IO.Path.GetDirectoryName(FileName))
            End If
        End If
        Dim strQuery As String = String.Format("SELECT * FROM [{0}]", System.IO.Path.GetFileName(FileName))
        Dim cnObject As OleDb.OleDbConnection = New OleDb.OleDbConnection(strCnString)
        Dim daObject As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(strQuery, cnObject)
        Try
            cnObject.Open()
            daObject.Fill(dtData)
        Catch ex As Exception
            Throw ex
        Finally
            cnObject.Close()
        End Try
        Return dtData
    End Function

    Public Shared Function ReadCSVFileFromACE(ByVal FileName As String) As DataTable
        Dim dtData As DataTable = New DataTable()
        ' Reads a comma-separated copy made by CSVToXLS in the same folder, which is why the
        ' original name's directory still serves as Data Source.
        Dim NewFileName As String = CSVToXLS(FileName)
        Dim strCnString As String
        strCnString = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Text;Excel 12.0; HDR=YES;FMT=Delimited""", System.IO.Path.GetDirectoryName(FileName))
        Dim strQuery As String = String.Format("SELECT * FROM [{0}]", System.IO.Path.GetFileName(NewFileName))
        Dim cnObject As OleDb.OleDbConnection = New OleDb.OleDbConnection(strCnString)
        Dim daObject As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(strQuery, cnObject)
        Try
            cnObject.Open()
            daObject.Fill(dtData)
        Catch ex As Exception
            Throw ex
        Finally
            cnObject.Close()
            ' The temporary copy is deleted whether or not the read succeeded.
            If System.IO.File.Exists(NewFileName) Then System.IO.File.Delete(NewFileName)
        End Try
        Return dtData
    End Function

    ''' <summary>
    ''' Only the folder is given to the provider, so the caller's query must name the file as a
    ''' table in its own FROM clause, such as SELECT * FROM [data.csv].
    ''' </summary>
    Public Shared Function ReadCSVFile(ByVal FileName As String, _
                                       ByVal SQLQueryString As String) As DataTable

        Dim dtData As DataTable = New DataTable()

        Dim strCnString As String = String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties=""text;HDR=YES;FMT=CSVDelimited""", System.IO.Path.GetDirectoryName(FileName))
        Dim cnObject As OleDb.OleDbConnection = New OleDb.OleDbConnection(strCnString)
        Dim daObject As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(SQLQueryString, cnObject)
        ' Opened before the Try, so a failure to open leaves without reaching the Finally.
        cnObject.Open()
        Try
            daObject.Fill(dtData)
        Catch ex As Exception
            Throw ex
        Finally
            cnObject.Close()
        End Try
        Return dtData

    End Function

    ''' <summary>
    ''' Loads every table reported by the provider's Tables schema (sheets and named ranges) into
    ''' its own DataTable named after TABLE_NAME, all collected in one DataSet.
    ''' </summary>
    Public Shared Function ReadXLSFileWithMicrosoftACE(ByVal FileName As String, ByVal SQLQueryString As String, Optional ByVal x64 As Boolean = False) As DataSet
        Dim dataAdapter As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter
        Dim ConnectionString As String = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties='Excel 12.0 Xml; HDR = Yes'", FileName.ToString)
        Dim excelConnection1 As OleDb.OleDbConnection = New OleDb.OleDbConnection(ConnectionString)
        Dim cmd As New OleDb.OleDbCommand
        Dim myDataSet = New DataSet
        Dim dsItems As DataSet = New DataSet
        Dim dt As DataTable
        Try


            'Set Command Connection
            cmd.Connection = excelConnection1

            'Open Excel Connection
            excelConnection1.Open()

            'Get Excel Schema
            dt = New DataTable
            dt = excelConnection1.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, Nothing)
            ' The schema call needs an open connection. After it is closed here, each Fill below
            ' opens and closes the connection again by itself, once per sheet.
            excelConnection1.Close()

            'Loop through all Sheets to get data    

            For Each dr As DataRow In dt.Rows
                Dim sheetName As String
                sheetName = dr("TABLE_NAME").ToString
                Dim dTable As DataTable = New DataTable(sheetName)

                cmd.CommandText = " SELECT * From [" & sheetName & "]; "
                dataAdapter.SelectCommand = cmd
                dataAdapter.Fill(dTable)
                myDataSet.Tables.Add(dTable)
            Next
        Catch ex As Exception
            Throw ex
        Finally
            excelConnection1.Close()
        End Try
        Return myDataSet
    End Function

    Public Shared Function ReadXLSFile(ByVal FileName As String, _
                                       ByVal SQLQueryString As String, Optional ByVal x64 As Boolean = False) As DataTable

        Dim dtData As DataTable = New DataTable
        ' A 64-bit process forces ACE regardless of the argument, since Jet loads only in 32-bit
        ' processes. Jet is chosen only when the caller passes False and the process is 32-bit.
        If x64 OrElse Environment.Is64BitProcess Then
            x64 = True
        Else
            x64 = False
        End If
        Dim ConnectionString As String

        If Not x64 Then
            ConnectionString = String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties=Excel 8.0;", FileName)
        Else
            ConnectionString = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties='Excel 12.0 Xml; HDR = Yes'", FileName)
        End If


        Dim cnObject As OleDb.OleDbConnection = New OleDb.OleDbConnection(ConnectionString)
        Dim daObject As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(SQLQueryString, cnObject)
        cnObject.Open()
        Try
            daObject.Fill(dtData)
        Catch ex As Exception
            Throw ex
        Finally
            cnObject.Close()
        End Try
        Return dtData

    End Function

    ''' <summary>
    ''' Builds CSV text: a header line of column names, then one line per row, with every line, the
    ''' last included, ending in CRLF. Fields are trimmed and never quoted, and Nothing and DBNull
    ''' become empty fields.
    ''' </summary>
    Public Shared Function CreateCSVFileString(ByVal dt As DataTable) As String
        Dim strTextForFile = New StringBuilder
        Dim ColumnNumber As Integer = 0
        Dim columnValue As String = ""
        For Each column As DataColumn In dt.Columns
            ColumnNumber += 1
            strTextForFile.Append(column.ColumnName)
            If ColumnNumber = dt.Columns.Count Then
                strTextForFile.Append(vbCrLf)
            Else
                strTextForFile.Append(",")
            End If
        Next

        For Each row As DataRow In dt.Rows
            ColumnNumber = 0

            For Each column As DataColumn In dt.Columns
                ColumnNumber += 1
                If row(column.ColumnName) Is Nothing Then
                    strTextForFile.Append("")
                ElseIf row(column.ColumnName) Is DBNull.Value Then
                    strTextForFile.Append("")
                Else
                    If column.DataType.ToString = "System.Decimal" Then
                        ' In Decimal columns commas become dots, so a value rendered as 1,5 under
                        ' a comma-decimal culture is written as 1.5.
                        strTextForFile.Append(row(column.ColumnName).ToString().Trim().Replace(",", "."))
                    Else
                        ' In all other columns commas become semicolons, so a value such as "red,
                        ' white" stays one field as "red; white".
                        strTextForFile.Append(row(column.ColumnName).ToString().Trim().Replace(",", ";"))
                    End If
                End If
                If ColumnNumber = dt.Columns.Count Then
                    strTextForFile.Append(vbCrLf)
                Else
                    strTextForFile.Append(",")
                End If
            Next

        Next

        Return strTextForFile.ToString()
    End Function

    ''' <summary>
    ''' Always reads the .csv file beside FileName, whatever extension FileName has. It writes a
    ''' copy with _Copy before .csv, replacing every tab with a comma, and returns the copy's path.
    ''' For example, data.txt leads to reading data.csv and writing data_Copy.csv.
    ''' </summary>
    Public Shared Function CSVToXLS(ByVal FileName As String) As String
        Dim strFilePath As String = Path.GetDirectoryName(FileName) & "\" & Path.GetFileNameWithoutExtension(FileName) & ".csv"
        Dim NewFilePath As String = Path.GetDirectoryName(FileName) & "\" & Path.GetFileNameWithoutExtension(FileName) & "_Copy.csv"
        Dim Result As String = NewFilePath
        Dim fIn As StreamReader
        fIn = New StreamReader(strFilePath)
        Dim fOut As StreamWriter
        fOut = New StreamWriter(NewFilePath)
        While fIn.EndOfStream = False
            Dim s As String
            s = fIn.ReadLine()
            s = s.Replace(vbTab, ",")
            fOut.WriteLine(s)
        End While
        fIn.Close()
        fOut.Close()
        Return Result
    End Function

End Class
End Namespace

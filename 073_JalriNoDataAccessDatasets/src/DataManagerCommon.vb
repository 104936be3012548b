Imports JalriNo.Enums
Imports System.Data.SqlClient
Imports System.Text
Imports iTextSharp.text
Imports iTextSharp.text.pdf

#Region " DataManagerCommon "
''' <summary>
''' Holds one connection string, plus an optional global one, and gives subclasses and callers
''' helpers to format values for SQL text, run SELECTs, stored procedures and commands, hand out
''' next ids, and write an invoice into an iTextSharp PDF document. Each helper that takes no
''' SqlCommand opens and closes its own connection from connString; the overloads that take a
''' command run on the caller's connection and whatever transaction it carries.
''' </summary>
Public Class DataManagerCommon
    ''' <summary>
    ''' Set once by the constructor and read by every helper that opens its own connection, so a
    ''' manager talks to exactly one database for its whole life.
    ''' </summary>
    Protected connString As String
    ''' <summary>
    ''' Stays "" when the constructor gets no second argument; BuildConnString(True) hands it out as
    ''' is, with no fallback.
    ''' </summary>
    Protected GlobalConnString As String
    ' The managers' pieces read the connection string kept in connString under these other names too;
    ' ConnectionStringGlobal holds the global one where the class is given it.
    Protected ConnectionString, _ConnectionString, DBConnectionString, dbCnnString, CnnString, strConnString, gs_ConnectionString, _strConn, _
              CONNECTION_STRING, strConn, _sConnString, _ApplicationConfiguration, ConnectionStr, StringConnection, mstrConnectionString, msAppConnStr, _
              Conexion, mvConnectionString, gConnStr, Connection, Connect, cnSQLStirng, _MainConnectionString, _connstring, _
              VendorId, TokenValue, SqlConnString, Session, Parameters, ConnectionStringBackOffice, ApplicationKey, AppUser, _
              mConnectionString, MyConnectionString, strConnectionString, dbConnection, con_SQLString, _SqlConnectionString, DataSourceClean, DBNAME, _
              globalConnStr, _conn, _cnWebFlowerMaterials, Database, DB_CONNECTION_NAME, Constr, ConnectionStringGlobal, gBDConnectionString, _
              STRCONNECTION, KeyConnectionString, strConnectionStringOLEDB, m_SqlConnectionString, conString, _dataSource, Config, _
              AppUserB2B, GetCnInsite As String
    ''' <summary>
    ''' The value -1, exposed as the integer that stands for no value, since Integer itself cannot
    ''' be Nothing.
    ''' </summary>
    Public Const IntNullValue As Integer = -1

    ''' <summary>
    ''' Plain holder for a sort column and a sort direction; it checks neither value itself.
    ''' </summary>
    Public Class SearchParam
        Public SortBy As String
        Public SortMode As String
    End Class

    ''' <summary>
    ''' Decides by trying a cast to System.Enum: a boxed enum casts and gives True, any other type
    ''' throws InvalidCastException, which is caught and turned into False. A Nothing argument casts
    ''' without error, so it also gives True.
    ''' </summary>
    Public Shared Function IsEnum(ByVal Obj As Object) As Boolean
        Try
            Dim EnumValue As System.Enum = CType(Obj, System.Enum)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nothing and DBNull both give "", so database nulls show as blanks. Other values go through
    ''' the VB Format function, and backquotes turn back into apostrophes because FormatSQLString
    ''' stores apostrophes as backquotes: a stored "O`Brien" displays as "O'Brien".
    ''' </summary>
    Public Shared Function FormatUIString(ByVal Value As Object, _
                                   ByVal FormatString As String) As String
        If Value Is Nothing Then : Return ""
        ElseIf Value Is DBNull.Value Then : Return ""
        Else : Return Format(Value, FormatString).Replace("`", "'").Trim()
        End If
    End Function

    ''' <summary>
    ''' Same as the two-argument overload, except that Nothing or DBNull returns NullFormatString
    ''' instead of "". A caller can pass "N/A", for example, to mark missing values.
    ''' </summary>
    Public Shared Function FormatUIString(ByVal Obj As Object, ByVal FormatString As String, ByVal NullFormatString As String) As String
        If Obj Is DBNull.Value OrElse Obj Is Nothing Then
            Return NullFormatString
        ElseIf Obj Is DBNull.Value Then
            Return NullFormatString
        Else
            Return Format(Obj, FormatString).Replace("`", "'").Trim()
        End If
    End Function

    ''' <summary>
    ''' Only nulls and trimming are handled here; backquotes are not turned back into apostrophes,
    ''' unlike the formatted overloads.
    ''' </summary>
    Public Shared Function FormatUIString(ByVal Value As Object) As String
        If Value Is Nothing Then : Return ""
        ElseIf Value Is DBNull.Value Then : Return ""
        Else : Return Value.ToString().Trim()
        End If
    End Function

    ''' <summary>
    ''' Turns a value into SQL literal text for string-built statements. Nothing, DBNull and
    ''' anything whose ToString is "" all become NULL. Enums become their integer value. Strings are
    ''' trimmed and quoted, with apostrophes swapped for backquotes, so "O'Brien " becomes
    ''' 'O`Brien'. Booleans become 1 or 0, and other types use invariant culture, so 1.5 is written
    ''' "1.5" in every locale.
    ''' </summary>
    Public Shared Function FormatSQLString(ByVal Value As Object) As String
        Dim SQLValue As String = "NULL"

        If Value Is Nothing Then
            Return "NULL"
        ElseIf Value Is DBNull.Value Then
            Return "NULL"
        ElseIf Value.ToString = "" Then
            Return "NULL"
        End If

        Dim ValueType As Type = Value.GetType()
        If ValueType.IsEnum Then
            SQLValue = CInt(Value).ToString
        Else
            ' Exact type checks: a subclass of one of these types, or any other type, falls
            ' through to the invariant-culture branch.
            If Value.GetType Is Type.GetType("System.String") Then
                SQLValue = "'" & Value.ToString().Replace("'", "`").Trim() & "'"
            ElseIf Value.GetType Is Type.GetType("System.DateTime") Then
                ' Value is typed Object, so this comparison is late-bound. A DateTime of zero
                ' ticks counts as no date.
                If Value = New DateTime(0) Then
                    SQLValue = "NULL"
                ElseIf Value = New DateTime(1800, 1, 1) Then
                    SQLValue = "NULL"
                Else
                    ' The fixed yyyy-MM-dd HH:mm:ss layout keeps the literal independent of the
                    ' machine's culture. Fractions of a second are dropped.
                    SQLValue = "'" & CDate(Value).ToString("yyyy-MM-dd HH:mm:ss") & "'"
                End If
            ElseIf Value.GetType Is Type.GetType("System.Boolean") Then
                If Value Then
                    ' The integer 1 or 0 is converted to the String SQLValue, giving the text "1"
                    ' or "0".
                    SQLValue = 1
                Else
                    SQLValue = 0
                End If
            Else
                SQLValue = System.Convert.ToString(Value, System.Globalization.CultureInfo.InvariantCulture)
            End If
        End If

        Return SQLValue
    End Function

    ' A column name, plain or bracketed, optionally dotted.
    Protected Const SqlName As String = "(\[[^\]]+\]|\w+)(\.(\[[^\]]+\]|\w+))*"

    ''' <summary>
    ''' Gives Value back unchanged when each comma-separated part of it, trimmed, is empty or
    ''' matches ItemPattern in full, case ignored (by default a column name with an optional ASC
    ''' or DESC); anything else throws ArgumentException naming ParamName. So only ids, column
    ''' names and sort terms reach the report SQL: CheckedList("3, 7", "-?\d+") gives "3, 7",
    ''' and "1) OR (1=1" throws.
    ''' </summary>
    Protected Shared Function CheckedList(ByVal Value As String, Optional ByVal ItemPattern As String = SqlName & "(\s+(ASC|DESC))?", Optional ByVal ParamName As String = Nothing) As String
        ' A Nothing Value is treated as "", which splits into one empty part and passes. Empty
        ' parts between commas also pass, so "3,,7" is accepted.
        For Each Part As String In If(Value, "").Split(","c)
            ' ItemPattern is wrapped in a group and anchored with ^ and \z, so alternatives inside
            ' it must each match the whole part. Using \z rather than $ means a part ending in a
            ' newline is rejected.
            If Part.Trim() <> "" AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(Part.Trim(), "^(" & ItemPattern & ")\z", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                Throw New ArgumentException("Invalid list item: " & Part.Trim(), ParamName)
            End If
        Next
        ' The original string comes back, not a rebuilt one, so spacing is kept as given and
        ' Nothing returns Nothing.
        Return Value
    End Function

    ''' <summary>
    ''' Shifts each character code up by Seed. Text first goes through ASCII, so non-ASCII
    ''' characters become '?'. The result goes through ASCII again, so any shifted code above 127
    ''' also becomes '?'. Decrypt with the same Seed restores the text only while every shifted code
    ''' stays within 0–127. Example: "AB" with Seed 3 gives "DE".
    ''' </summary>
    Public Shared Function Encrypt(ByVal Text As String, ByVal Seed As Integer) As String
        Dim Bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(Text)
        Dim Chars() As Char = System.Text.Encoding.ASCII.GetChars(Bytes)
        Dim EncChars() As Char
        Dim i As Integer = 0

        For Each CurrentChar As Char In Chars
            ' Grows the array by one slot per character and keeps the earlier slots, so its final
            ' length equals the number of characters.
            ReDim Preserve EncChars(i)
            EncChars(i) = ChrW(Asc(CurrentChar) + Seed)
            i += 1
        Next

        Return System.Text.Encoding.ASCII.GetString(System.Text.Encoding.ASCII.GetBytes(EncChars))
    End Function

    ''' <summary>
    ''' Reverses Encrypt by subtracting Seed from each code. "DE" with Seed 3 gives "AB". The result
    ''' goes through ASCII again, so codes outside 0–127 come out as '?'.
    ''' </summary>
    Public Shared Function Decrypt(ByVal EncryptedText As String, ByVal Seed As Integer) As String
        Dim Bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(EncryptedText)
        Dim Chars() As Char = System.Text.Encoding.ASCII.GetChars(Bytes)
        Dim DecChars() As Char
        Dim i As Integer = 0

        For Each CurrentChar As Char In Chars
            ReDim Preserve DecChars(i)
            DecChars(i) = ChrW(AscW(CurrentChar) - Seed)
            i += 1
        Next

        Return System.Text.Encoding.ASCII.GetString(System.Text.Encoding.ASCII.GetBytes(DecChars))
    End Function

    ''' <summary>
    ''' Converts with Convert.ChangeType and trims strings. Despite the name, nothing is caught: a
    ''' value that cannot convert throws out of here. Nothing or DBNull gives Nothing when
    ''' IsNullable is set. Otherwise it gives a type default: 1800-01-01 for dates (FormatSQLString
    ''' writes that back as NULL), "" for strings, False for booleans, and an Integer 0 for every
    ''' other type code.
    ''' </summary>
    Public Shared Function TryParse(ByVal Expression As Object, ByVal ExpectedType As TypeCode, Optional ByVal IsNullable As Boolean = False) As Object
        If Expression IsNot Nothing AndAlso Expression IsNot DBNull.Value Then
            ' Assigning to the function name sets the return value. The string check below then
            ' trims it in place.
            TryParse = Convert.ChangeType(Expression, ExpectedType)
            If ExpectedType = TypeCode.String Then
                TryParse = TryParse.ToString().Trim()
            End If
        Else
            If IsNullable Then
                TryParse = Nothing
            Else
                If ExpectedType = TypeCode.DateTime Then
                    TryParse = New Date(1800, 1, 1)
                ElseIf ExpectedType = TypeCode.String Then
                    TryParse = ""
                ElseIf ExpectedType = TypeCode.Boolean Then
                    TryParse = False
                Else
                    TryParse = 0
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns a one-column table, with the same name and type as FieldName, holding each distinct
    ''' value once. Select("", FieldName) returns every row sorted by that field, so equal values
    ''' sit next to each other and only the previous value needs comparing. Example: 3, 1, 3, 1
    ''' sorts to 1, 1, 3, 3 and yields 1, 3.
    ''' </summary>
    Public Function SelectDistinct(ByVal SourceTable As DataTable, ByVal FieldName As String) As DataTable
        ' Create a new DataTable.
        Dim dt As New DataTable

        ' Add the field we are interested in. Cleverly uses the syntax of
        ' the DataColumn to create it.
        dt.Columns.Add(FieldName, SourceTable.Columns(FieldName).DataType)

        ' Starts as Nothing, so the first row is always added. After that it holds a real value or
        ' DBNull, never Nothing.
        Dim LastValue As Object
        For Each dr As DataRow In SourceTable.Select("", FieldName)

            ' If LastValue is nothing or we have a new value, then
            ' add it.

            If LastValue Is Nothing OrElse Not (ColumnEqual(LastValue, dr(FieldName))) Then
                LastValue = dr(FieldName)

                ' Add a row with the new value.
                dt.Rows.Add(New Object() {LastValue})

            End If
        Next
        Return dt
    End Function

    ' Compare the values that are always contained in the column.
    Private Function ColumnEqual(ByVal A As Object, ByVal B As Object) As Boolean
        ' Compares two values to see if they are equal. Also compares DBNULL.Value.
        ' Note: For this to work A and B must be of the same type.
        If A Is DBNull.Value And B Is DBNull.Value Then Return True ' Both are DBNull.Value.
        If A Is DBNull.Value Or B Is DBNull.Value Then Return False ' Only one is DBNull.Value.
        ' A and B are typed Object, so = uses VB's late-bound comparison rules for whatever types
        ' they hold.
        Return (A = B)  ' Value type standard comparison
    End Function

    ''' <summary>
    ''' Writes one event through the SaveEventLogItem stored procedure on its own connection; the
    ''' Using blocks dispose the command and connection even when the call throws. A Nothing string
    ''' argument leaves that parameter's Value null, and SqlClient then sends it as DEFAULT rather
    ''' than as NULL.
    ''' </summary>
    Public Sub SaveEventLogItem(ByVal eventLogRecipient As String, ByVal eventType As Integer, ByVal user As String, ByVal category As String, ByVal source As String, ByVal message As String, ByVal entity As String, ByVal value As String, ByVal eventName As String)
        Using connection As New SqlClient.SqlConnection(connString)
            Using command As New SqlClient.SqlCommand
                Dim arrayParameters() As SqlParameter = {
                            New SqlParameter("@EventLogRecipient", eventLogRecipient),
                            New SqlParameter("@EventType", eventType),
                            New SqlParameter("@User", user),
                            New SqlParameter("@Category", category),
                            New SqlParameter("@Source", source),
                            New SqlParameter("@Message", message),
                            New SqlParameter("@Entity", entity),
                            New SqlParameter("@Value", value),
                            New SqlParameter("@EventName", eventName)
                            }

                command.Connection = connection
                command.CommandType = CommandType.StoredProcedure
                command.CommandText = "SaveEventLogItem"
                command.Parameters.AddRange(arrayParameters)
                connection.Open()
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#Region "Constructors "
    ''' <summary>
    ''' Keeps both strings and copies the main one into every alias field, so subclass code reaching
    ''' for any of those names gets the same database.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String, Optional ByVal GlobalConnectionString As String = "")
        connString = ConnectionString
        GlobalConnString = GlobalConnectionString
        Me.ConnectionString = connString : Me._ConnectionString = connString : Me.DBConnectionString = connString : Me.dbCnnString = connString : Me.CnnString = connString : Me.strConnString = connString
        Me.gs_ConnectionString = connString : Me._strConn = connString : Me.CONNECTION_STRING = connString : Me.strConn = connString : Me._sConnString = connString : Me._ApplicationConfiguration = connString
        Me.ConnectionStr = connString : Me.StringConnection = connString : Me.mstrConnectionString = connString : Me.msAppConnStr = connString : Me.Conexion = connString : Me.mvConnectionString = connString
        Me.gConnStr = connString : Me.Connection = connString : Me.Connect = connString : Me.cnSQLStirng = connString : Me._MainConnectionString = connString : Me._connstring = connString
        Me.VendorId = connString : Me.TokenValue = connString : Me.SqlConnString = connString : Me.Session = connString : Me.Parameters = connString : Me.ConnectionStringBackOffice = connString
        Me.ApplicationKey = connString : Me.AppUser = connString : Me.mConnectionString = connString : Me.MyConnectionString = connString : Me.strConnectionString = connString : Me.dbConnection = connString
        Me.con_SQLString = connString : Me._SqlConnectionString = connString : Me.DataSourceClean = connString : Me.DBNAME = connString : Me.globalConnStr = connString : Me._conn = connString
        ' ConnectionStringGlobal falls back to the main string when no global one is given.
        ' GlobalConnString itself stays "", so BuildConnString(True) and ConnectionStringGlobal
        ' differ in that case.
        Me._cnWebFlowerMaterials = connString : Me.Database = connString : Me.DB_CONNECTION_NAME = connString : Me.Constr = connString : Me.ConnectionStringGlobal = If(GlobalConnString <> "", GlobalConnString, connString) : Me.gBDConnectionString = connString
        Me.STRCONNECTION = connString : Me.KeyConnectionString = connString : Me.strConnectionStringOLEDB = connString : Me.m_SqlConnectionString = connString : Me.conString = connString : Me._dataSource = connString
        Me.Config = connString : Me.AppUserB2B = connString : Me.GetCnInsite = connString
    End Sub
#End Region

    ''' <summary>
    ''' Returns connString, the same as GetConnectionString; both are there for subclasses that use
    ''' either name.
    ''' </summary>
    Protected Function GetConnString() As String
        Return connString
    End Function

    Protected Function GetConnectionString() As String
        Return connString
    End Function

    ''' <summary>
    ''' Returns GlobalConnString or connString with no fallback, so UseGlobal True with no global
    ''' string given returns "".
    ''' </summary>
    Protected Function BuildConnString(ByVal UseGlobal As Boolean) As String
        Return If(UseGlobal, GlobalConnString, connString)
    End Function

    ''' <summary>
    ''' Asks the database for its current GETDATE() passed through the
    ''' dbo.GetDateApplyingOffsetTimeZone function. The scalar result is converted implicitly to
    ''' String, so the text form depends on the type that function returns.
    ''' </summary>
    Public Function GetDateNowApplyingOffsetTimeZone() As String

        Dim conn As New SqlConnection(connString)
        Dim comm As New SqlCommand
        Dim datenowOffset As String
        Dim strSQL As String = "SELECT [dbo].[GetDateApplyingOffsetTimeZone](GETDATE())"
        comm.Connection = conn
        ' The connection opens before the Try, so the Finally cleanup only runs once opening has
        ' succeeded.
        comm.Connection.Open()
        Try
            comm.CommandText = strSQL
            datenowOffset = comm.ExecuteScalar()

        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            comm.Dispose()
        End Try
        Return datenowOffset
    End Function

    ''' <summary>
    ''' Returns one more than the highest ExternalSequenceNumber among the order's lines: lines
    ''' numbered 1, 2 and 5 give 6. An order with no lines makes MAX return NULL, and NULL + 1 stays
    ''' NULL, so the DBNull branch gives 1. OrderId is an Integer, so only digits and a sign reach
    ''' the SQL text.
    ''' </summary>
    Public Function GetNextExternalSequenceNumber(ByVal OrderId As Integer) As Integer
        Dim conn As New SqlConnection(connString)
        Dim comm As New SqlCommand
        Dim res As String
        Dim result As Object
        Dim strSQL As String = String.Format("SELECT MAX(ExternalSequenceNumber) + 1 AS NextExternalSequenceNumber FROM tblOrderLines WHERE OrderId = {0}", OrderId)
        comm.Connection = conn
        comm.Connection.Open()
        Try
            comm.CommandText = strSQL
            result = comm.ExecuteScalar
            If IsDBNull(result) Then
                ' res is a String, so 1 is stored as "1". The Return converts it back to Integer.
                res = 1
            Else
                res = Convert.ToInt32(result)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            comm.Dispose()
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Runs SQL text with optional parameters and loads every row into a new DataTable. The
    ''' parameters stay in this command's collection after the call, and SqlClient refuses to add a
    ''' parameter that another collection already holds, so each call needs fresh SqlParameter
    ''' objects.
    ''' </summary>
    Protected Function GetDataTableReader(ByVal SQLString As String, Optional SQLParameters As List(Of SqlParameter) = Nothing) As DataTable
        Using connection As New SqlConnection(connString)
            Dim command As New SqlCommand(SQLString, connection)

            If SQLParameters IsNot Nothing AndAlso SQLParameters.Count > 0 Then
                For Each param As SqlParameter In SQLParameters
                    command.Parameters.Add(param)
                Next
            End If

            connection.Open()
            ' CloseConnection makes closing the reader close the connection as well. The Using
            ' block also disposes it when the method leaves.
            Dim reader As SqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)

            Dim resultsDataTable As New DataTable
            resultsDataTable.Load(reader)
            GetDataTableReader = resultsDataTable
        End Using
    End Function

#Region "Fill DataTable (SELECT)"
    ''' <summary>
    ''' Runs a SELECT and returns its rows under the default 30-second command timeout. The
    ''' connection is opened before the adapter is built, so Fill uses it as is, and the Finally
    ''' closes it.
    ''' </summary>
    Protected Function GetDataTable(ByVal SQLString As String) As DataTable
        Dim DT As New DataTable()
        Dim Connection As New SqlConnection(connString)
        Dim DA As SqlDataAdapter
        Connection.Open()
        Try
            DA = New SqlDataAdapter(SQLString, Connection)
            DA.Fill(DT)
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            DA.Dispose()
            Connection.Dispose()
        End Try

        Return DT
    End Function

    ''' <summary>
    ''' Public gateway to the protected GetDataTable, so code outside the subclasses can run a
    ''' SELECT text directly.
    ''' </summary>
    Public Function GetDataTableGeneral(ByVal SQLString As String) As DataTable
        Return GetDataTable(SQLString)
    End Function

    ''' <summary>
    ''' TimeOut is in seconds and applies to the adapter's select command; 0 means no limit.
    ''' </summary>
    Protected Function GetDataTable(ByVal SQLString As String, ByVal TimeOut As Integer) As DataTable
        Dim DT As New DataTable()
        Dim Connection As New SqlConnection(connString)
        Dim DA As SqlDataAdapter
        Connection.Open()
        Try
            DA = New SqlDataAdapter(SQLString, Connection)
            DA.SelectCommand.CommandTimeout = TimeOut
            DA.Fill(DT)
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            DA.Dispose()
            Connection.Dispose()

        End Try

        Return DT
    End Function

    ''' <summary>
    ''' Runs on the caller's command, so its connection, transaction and any parameters apply, and
    ''' its previous CommandText is overwritten. Fill opens a closed connection and closes it again,
    ''' and leaves an open one open. The caller keeps ownership of the command.
    ''' </summary>
    Protected Function GetDataTable(ByVal SQLString As String, ByVal Command As SqlClient.SqlCommand) As DataTable
        Dim DT As New DataTable()
        Dim DA As SqlDataAdapter
        Try
            Command.CommandText = SQLString

            DA = New SqlDataAdapter(Command)
            DA.Fill(DT)
        Catch ex As Exception
            Throw ex
        Finally
            DA.Dispose()
        End Try

        Return DT
    End Function

    ''' <summary>
    ''' SELECT TOP 0 returns the table's columns and types with no rows. The whole name is bracketed
    ''' with any ] doubled, so "a]b" becomes [a]]b], and "dbo.Orders" is read as a single name
    ''' [dbo.Orders], not as schema and table.
    ''' </summary>
    Public Function GetDataTableStructure(ByVal TableName As String) As DataTable
        Dim DT As New DataTable()
        Dim Connection As New SqlConnection(connString)
        Dim DA As SqlDataAdapter
        Connection.Open()
        Try
            DA = New SqlDataAdapter("SELECT TOP 0 * FROM [" & Replace(TableName, "]", "]]") & "]", Connection)
            DA.Fill(DT)
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            DA.Dispose()
            Connection.Dispose()
        End Try

        Return DT
    End Function

    ''' <summary>
    ''' Same as GetDataTable, except that CommandTimeout 0 lets the query run with no time limit.
    ''' </summary>
    Protected Function GetDataTableCmd(ByVal SQLString As String) As DataTable
        Dim DT As New DataTable()

        Dim Connection As New SqlConnection(connString)
        Dim DA As SqlDataAdapter
        Dim Command As SqlCommand = New SqlCommand
        Connection.Open()
        Try
            Command.Connection = Connection

            Command.CommandType = CommandType.Text
            Command.CommandText = SQLString

            Command.CommandTimeout = 0

            DA = New SqlDataAdapter(Command)
            DA.Fill(DT)
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            DA.Dispose()
            Connection.Dispose()
        End Try

        Return DT
    End Function

#End Region

#Region "Fill DataTable (Stored Procedures)"
    ''' <summary>
    ''' Runs a stored procedure with a 360-second timeout and returns its first result set. A call
    ''' with no parameters passes an empty ParamArray; the Nothing check only covers an explicit
    ''' Nothing. The parameters stay attached to this command, so the objects cannot be added to
    ''' another command afterwards.
    ''' </summary>
    Protected Function GetDataTableInStoredProcedure(ByVal storedProcedureName As String, ByVal ParamArray ArrayParameters As SqlParameter()) As DataTable
        Using oConn As New SqlClient.SqlConnection(connString)
            oConn.Open()
            Using Command As New SqlClient.SqlCommand
                Command.Connection = oConn
                Command.CommandType = CommandType.StoredProcedure
                Command.CommandText = storedProcedureName
                Command.CommandTimeout = 360

                If Not ArrayParameters Is Nothing Then
                    For Each item As SqlClient.SqlParameter In ArrayParameters
                        Command.Parameters.Add(item)
                    Next
                End If
                Using oDa As New SqlClient.SqlDataAdapter(Command)
                    GetDataTableInStoredProcedure = New DataTable
                    oDa.Fill(GetDataTableInStoredProcedure)
                End Using
            End Using

        End Using
    End Function

    ''' <summary>
    ''' Returns every result set of the procedure, one DataTable each, named Table, Table1 and so on
    ''' by the adapter. Returning from inside the Using blocks still disposes the command and the
    ''' connection.
    ''' </summary>
    Protected Function GetDataSetInStoredProcedure(ByVal storedProcedureName As String, ByVal ParamArray ArrayParameters As SqlParameter()) As DataSet
        Using oConn As New SqlClient.SqlConnection(connString)
            oConn.Open()

            Using command = New SqlClient.SqlCommand
                command.Connection = oConn
                command.CommandType = CommandType.StoredProcedure
                command.CommandText = storedProcedureName
                command.CommandTimeout = 360

                If Not ArrayParameters Is Nothing Then
                    For Each sqlParameter As SqlClient.SqlParameter In ArrayParameters
                        command.Parameters.Add(sqlParameter)
                    Next
                End If

                Dim adapter As New SqlClient.SqlDataAdapter()
                adapter.SelectCommand = command
                Dim result As New DataSet
                adapter.Fill(result)

                Return result
            End Using

        End Using
    End Function

    ''' <summary>
    ''' Unlike the two methods above, this one never opens the connection: Fill opens and closes it.
    ''' The command also keeps the default 30-second timeout instead of 360.
    ''' </summary>
    Protected Function ExecuteProcedureDataSet(ByVal procedureName As String, Optional SQLParameters As List(Of SqlParameter) = Nothing) As DataSet
        Using connection As New SqlConnection(connString)
            Dim command As New SqlCommand(procedureName, connection)
            Dim resultsDataSet As New DataSet
            command.CommandType = CommandType.StoredProcedure

            If SQLParameters IsNot Nothing AndAlso SQLParameters.Any() Then command.Parameters.AddRange(SQLParameters.ToArray())

            Using adapter As New SqlDataAdapter(command)
                adapter.Fill(resultsDataSet)
            End Using

            Return resultsDataSet
        End Using
    End Function

#End Region

#Region "Select Only"
    ''' <summary>
    ''' Returns every row and column of the named table, with the name placed into the SQL text as
    ''' given.
    ''' </summary>
    Public Function GetObjectFromSQLTable(ByVal TableName As String) As DataTable
        Dim strsql As String = "SELECT * FROM " & TableName
        Return GetDataTable(strsql)
    End Function

    ''' <summary>
    ''' Builds an id/name lookup. When the stored product model is 0, it stacks Pk/Name from
    ''' TableName over Pk2/Name2 from TableName2 with UNION ALL. Otherwise it reads TableName2
    ''' alone, aliasing Name2 as FieldName next to a column literally named Name. Recipe and combo
    ''' sources keep only rows with LifeCycle = 0.
    ''' </summary>
    Public Function GetObjectFromSQLTable(ByVal TableName As String, ByVal TableName2 As String, ByVal Pk As String, ByVal Pk2 As String, ByVal Name As String, ByVal Name2 As String) As DataTable
        ' Reads the settings table on a connection of its own before the lookup query runs.
        Dim Model As ActiveProductModel = GetActiveProductModel()
        Dim strSql As String

        If Model = ActiveProductModel.FloraFacile Then
            strSql = " SELECT " + Pk + "," + Name + " " + _
                        IIf(Pk = Name, " AS FieldName ", "") + _
                        " FROM " + TableName
            If Pk = "RecipeId" Or Pk = "ComboId" Then
                strSql = strSql + " WHERE LifeCycle = 0 "
            End If
            strSql = strSql + " UNION ALL "
            strSql = strSql + " SELECT " & Pk2 & "," & Name2 & _
                        " FROM " & TableName2
            If Pk2 = "RecipeId" Or Pk2 = "ComboId" Then
                strSql = strSql + " WHERE LifeCycle = 0 "
            End If

            ' After UNION ALL, ORDER BY sorts the combined rows, and it must use a column name
            ' from the first SELECT, which is why Pk is used here and not Pk2.
            strSql = strSql + " ORDER BY " + Pk + " ASC "
        Else
            ' strSql is still Nothing here; VB string concatenation treats Nothing as "", so the
            ' text starts with the SELECT.
            strSql = strSql + " SELECT " & Pk2 & "," & Name2 & _
                          " AS FieldName ,Name" & _
                          " FROM " & TableName2
            If Pk2 = "RecipeId" Or Pk2 = "ComboId" Then
                strSql = strSql + " WHERE LifeCycle = 0 "
            End If
            strSql = strSql & " ORDER BY " + Pk2 + " ASC "
        End If

        Return GetDataTable(strSql, 360)
    End Function

    ''' <summary>
    ''' Reads ActiveProductModel from the settings row with Id = 0. The value 0 selects the model
    ''' that GetObjectFromSQLTable serves with the two-table UNION, and any other value selects the
    ''' other model. A missing row makes ExecuteScalar return Nothing, which converts to 0.
    ''' </summary>
    Public Function GetActiveProductModel() As ActiveProductModel
        Dim Conn As New SqlConnection(connString)
        Dim Command As New SqlCommand
        Dim Model As Integer
        Dim SQL As String

        Conn.Open()
        Command.Connection = Conn

        Try
            SQL = " SELECT ActiveProductModel FROM [dbo].[Settings.Products] WHERE Id = 0 "
            Command.CommandText = SQL
            Model = Command.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Command.Dispose()
        End Try

        If Model = 0 Then
            Return ActiveProductModel.FloraFacile
        Else
            Return ActiveProductModel.PlantWareHouse
        End If
    End Function

    ''' <summary>
    ''' Returns MAX(id) + 1, so ids 4 and 9 give 10. An empty table gives 0, not 1, unlike
    ''' GetNextExternalSequenceNumber. Table and column names go into the SQL text as given.
    ''' </summary>
    Protected Function GetNextID(ByVal TableName As String, ByVal IDColumnName As String) As Long
        Dim NextID As Long = 0
        Dim MaxID As Object = GetScalar("SELECT MAX(" & IDColumnName & ") + 1 AS MaxID FROM " & TableName)

        If MaxID Is Nothing OrElse MaxID Is DBNull.Value Then
            NextID = 0
        Else
            NextID = Long.Parse(CStr(MaxID))
        End If

        Return NextID
    End Function

    ''' <summary>
    ''' The filter is added as the raw text FilterColumn = FilterCondition, so a string condition
    ''' needs its quotes from the caller, for example from FormatSQLString.
    ''' </summary>
    Protected Function GetNextID(ByVal TableName As String, ByVal IDColumnName As String, ByVal FilterColumn As String, ByVal FilterCondition As String) As Long
        Dim NextID As Long = 0
        Dim MaxID As Object = GetScalar("SELECT MAX(" & IDColumnName & ") + 1 AS MaxId FROM " & TableName & " WHERE " & FilterColumn & " = " & FilterCondition)

        If MaxID Is Nothing OrElse MaxID Is DBNull.Value Then
            NextID = 0
        Else
            NextID = Long.Parse(CStr(MaxID))
        End If

        Return NextID
    End Function

    ''' <summary>
    ''' Runs on the caller's command, which must already have an open connection, because
    ''' ExecuteScalar needs one. This lets the id be read inside the caller's transaction. The
    ''' command's previous text is replaced, and the Long result is narrowed with CInt.
    ''' </summary>
    Protected Function GetNextID(ByVal tableName As String, ByVal IdName As String, ByVal Command As SqlClient.SqlCommand) As Integer
        Dim SQL As String
        Dim NextID As Long = 0

        SQL = "SELECT MAX(" & IdName & ") + 1 AS MaxId FROM " & tableName
        Command.CommandText = SQL
        Dim MaxID As Object = Command.ExecuteScalar()

        If MaxID Is Nothing OrElse MaxID Is DBNull.Value Then
            NextID = 0
        Else
            NextID = Long.Parse(CStr(MaxID))
        End If

        Return CInt(NextID)
    End Function
#End Region

#Region "Execute Query (UPDATE, INSERT, DELETE...)"
    ''' <summary>
    ''' Uses the caller's command and its open connection, transaction and any attached parameters,
    ''' after switching it to text mode.
    ''' </summary>
    Protected Sub ExecuteNonQuery(ByVal SQLString As String, ByRef command As SqlClient.SqlCommand)
        command.CommandType = CommandType.Text
        command.CommandText = SQLString
        command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Runs one statement on a connection of its own and ignores the affected-row count.
    ''' </summary>
    Protected Sub ExecuteNonQuery(ByVal SQLString As String)
        Using connection As New SqlClient.SqlConnection(connString)
            Using command As New SqlClient.SqlCommand
                command.Connection = connection
                command.CommandType = CommandType.Text
                command.CommandText = SQLString
                connection.Open()
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row: Nothing when there are no rows, DBNull when that
    ''' value is NULL. TimeOut is in seconds, and 0 means no limit.
    ''' </summary>
    Protected Function GetScalar(ByVal SQLString As String, ByVal TimeOut As Integer) As Object
        Dim Conn As New SqlConnection(connString)
        Dim Cmd As New SqlCommand
        Cmd.Connection = Conn
        Cmd.Connection.Open()
        Try
            Cmd.CommandTimeout = TimeOut
            Cmd.CommandText = SQLString
            Return Cmd.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Cmd.Dispose()
        End Try
    End Function

    Protected Function GetScalar(ByVal SQLString As String) As Object
        Using connection As New SqlClient.SqlConnection(connString)
            Using command As New SqlClient.SqlCommand
                command.Connection = connection
                command.CommandType = CommandType.Text
                command.CommandText = SQLString
                connection.Open()
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The caller's CommandType is left as it is. If the command was last used for a stored
    ''' procedure, the text is taken as a procedure name.
    ''' </summary>
    Protected Function GetScalar(ByVal SQLString As String, ByVal Command As SqlClient.SqlCommand) As Object
        Try
            Command.CommandText = SQLString
            Return Command.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function

#End Region
#Region "Execute Query GenerateInvoice Alreza"
    ''' <summary>
    ''' Writes the invoice into an already open iTextSharp Document. It adds a four-column table of
    ''' the company logo with store, invoice date and invoice number, then calls
    ''' CreateAddresInvoice, which adds the address and vendor tables and then calls
    ''' CreateDetailInvoice for the lines. Row 0 of DtInformation and of the company info supplies
    ''' every field, so an empty table throws.
    ''' </summary>
    Public Sub GenerateAlrezaInvoice(ByVal myDocument As Document, ByVal DtInformation As DataTable, ByVal CompanyId As Integer, ByVal urlImage As String)
        Dim Dm As New DBManagerSettings(connString)
        Dim dmcompanies As New DataManagerCompanies(connString)
        Dim PdfTbl As New PdfPTable(4)
        Dim row As DataRow = dmcompanies.GetCompanyInfo(CompanyId).Rows(0)
        ' Relative widths: four equal values give each column a quarter of the table width.
        PdfTbl.SetWidths({100, 100, 100, 100})
        PdfTbl.TotalWidth = 550
        Dim PrefixInvoice = Dm.GetAccountingSettings(Nothing)("PrefixInvoice")
        ' urlImage and the trimmed Logo value are joined with nothing between them, so urlImage
        ' must carry its own trailing separator.
        Dim FullImagePath As String = urlImage & CStr(row("Logo")).Trim
        Dim MyImage As Image = Image.GetInstance(FullImagePath)
        MyImage.ScaleToFit(100, 50)
        MyImage.Alignment = Element.ALIGN_CENTER
        Dim store As String = DtInformation.Rows(0)("StoreNumber")
        Dim invoice As String = DtInformation.Rows(0)("Invoice")
        Dim dateInvoiced As String = Convert.ToDateTime(DtInformation.Rows(0)("DateInvoiced")).ToShortDateString
        Dim Font12 As New Font(Font.HELVETICA, 12, Font.BOLD)
        Dim Criteria1 = {
                         New PdfPCell(MyImage),
                         New PdfPCell(New Phrase("STORE", New Font(Font12))),
                         New PdfPCell(New Phrase("INVOICE DATE", New Font(Font12))),
                         New PdfPCell(New Phrase("INVOICE", New Font(Font12)))
                         }


        Criteria1(0).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria1(1).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria1(2).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria1(3).HorizontalAlignment = Element.ALIGN_CENTER
        ' Border 0 draws no edges, so the heading row shows no lines.
        Criteria1(0).Border = 0
        Criteria1(1).Border = 0
        Criteria1(2).Border = 0
        Criteria1(3).Border = 0

        Dim Criteria2 = {
                         New PdfPCell(),
                         New PdfPCell(New Phrase(IIf(String.IsNullOrEmpty(store), "", store), New Font(Font12))),
                         New PdfPCell(New Phrase(dateInvoiced, New Font(Font12))),
                         New PdfPCell(New Phrase(PrefixInvoice + invoice.PadLeft(6, "0"), New Font(Font12)))
                         }
        Criteria2(0).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria2(1).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria2(2).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria2(3).HorizontalAlignment = Element.ALIGN_CENTER
        ' Border 2 is iTextSharp's bottom-edge flag (Rectangle.BOTTOM), so only a rule under the
        ' values row is drawn.
        Criteria2(0).Border = 2
        Criteria2(1).Border = 2
        Criteria2(2).Border = 2
        Criteria2(3).Border = 2

        ' Rows go straight into PdfTbl.Rows instead of through AddCell, so each cell array must
        ' have exactly as many cells as the table has columns.
        Dim row1 As PdfPRow = New PdfPRow(Criteria1)
        PdfTbl.Rows.Add(row1)
        row1 = New PdfPRow(Criteria2)
        PdfTbl.Rows.Add(row1)
        PdfTbl.SpacingAfter = 10

        myDocument.Add(PdfTbl)


        ' Order matters: each table is added to the document before the next one is built, so the
        ' header comes first on the page.
        CreateAddresInvoice(myDocument, DtInformation, CompanyId)

    End Sub

    ''' <summary>
    ''' Adds two tables: the company's bill-to address beside the invoice's ship-to and bill-to
    ''' values, then vendor number, PO, salesperson and payment terms. Then it hands over to
    ''' CreateDetailInvoice.
    ''' </summary>
    Private Sub CreateAddresInvoice(ByVal myDocument As Document, ByVal dtInformation As DataTable, ByVal CompanyId As Integer)
        Dim PdfTbl As New PdfPTable(3)
        Dim dmcompanies As New DataManagerCompanies(connString)
        Dim row As DataRow = dmcompanies.GetCompanyInfo(CompanyId).Rows(0)
        PdfTbl.SetWidths({120, 180, 110})
        PdfTbl.TotalWidth = 650
        Dim Font12 As New Font(Font.HELVETICA, 11, Font.NORMAL)
        ' ShipTo must hold at least two underscores: "Name_Street_City" becomes three lines, text
        ' after a third underscore is dropped, and fewer than three parts throws
        ' IndexOutOfRangeException.
        Dim shipto = dtInformation.Rows(0)("ShipTo").ToString.Split("_")(0) + Environment.NewLine +
                    dtInformation.Rows(0)("ShipTo").ToString.Split("_")(1) + Environment.NewLine +
                    dtInformation.Rows(0)("ShipTo").ToString.Split("_")(2)

        Dim BillTo As String = dtInformation.Rows(0)("BillTo")
        ' The company's bill address and city go on one line and the phone number on the next.
        Dim address As String = row("BillAddress") + " " + row("BillCity") + " " + Environment.NewLine + row("BillPhoneNumber")
        Dim Criteria1 = {
                        New PdfPCell(New Phrase(address, New Font(Font12))),
                        New PdfPCell(New Phrase("Ship To:" + shipto, New Font(Font12))),
                        New PdfPCell(New Phrase("Bill To:" + BillTo, New Font(Font12)))
                        }
        Criteria1(0).Border = 0
        Criteria1(1).Border = 0
        Criteria1(2).Border = 0

        Dim row1 As PdfPRow = New PdfPRow(Criteria1)
        PdfTbl.Rows.Add(row1)
        PdfTbl.SpacingAfter = 12
        myDocument.Add(PdfTbl)


        ' A fresh four-column table for the vendor headings and their values; the PdfTbl variable
        ' is reused.
        PdfTbl = New PdfPTable(4)
        PdfTbl.SetWidths({120, 110, 110, 110})
        PdfTbl.TotalWidth = 650



        Dim Font12Bold As New Font(Font.HELVETICA, 12, Font.BOLD)
        Dim Criteria3 = {
                         New PdfPCell(New Phrase("Vendor Number", New Font(Font12Bold))),
                         New PdfPCell(New Phrase("P.O #", New Font(Font12Bold))),
                         New PdfPCell(New Phrase("Sales Person", New Font(Font12Bold))),
                         New PdfPCell(New Phrase("Payment Terms", New Font(Font12Bold)))
                         }
        Criteria3(0).Border = 0
        Criteria3(0).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria3(1).Border = 0
        Criteria3(1).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria3(2).Border = 0
        Criteria3(2).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria3(3).Border = 0
        Criteria3(3).HorizontalAlignment = Element.ALIGN_CENTER

        Dim VendorNumber As String = dtInformation.Rows(0)("VendorNumber")
        Dim PONumber As String = dtInformation.Rows(0)("PONumber")
        Dim salesPerson As String = dtInformation.Rows(0)("SalesPerson")
        Dim PaymentTerm As String = dtInformation.Rows(0)("PaymentTerms")
        Dim Criteria4 = {
                         New PdfPCell(New Phrase(VendorNumber, New Font(Font12))),
                         New PdfPCell(New Phrase(PONumber, New Font(Font12))),
                         New PdfPCell(New Phrase(salesPerson, New Font(Font12))),
                         New PdfPCell(New Phrase(PaymentTerm, New Font(Font12)))
                         }
        Criteria4(0).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria4(1).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria4(2).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria4(3).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria4(0).Border = 0
        Criteria4(1).Border = 0
        Criteria4(2).Border = 0
        Criteria4(3).Border = 0
        row1 = New PdfPRow(Criteria3)
        PdfTbl.Rows.Add(row1)
        PdfTbl.SpacingAfter = 12
        row1 = New PdfPRow(Criteria4)
        PdfTbl.Rows.Add(row1)
        PdfTbl.SpacingAfter = 12
        myDocument.Add(PdfTbl)
        ' The detail table follows the vendor table on the page.
        CreateDetailInvoice(myDocument, dtInformation)


    End Sub
    ''' <summary>
    ''' Adds a six-column table: a heading row with bottom rules, one row per record returned for
    ''' the invoice number, and a TOTAL row. The decimals start at 0, so an invoice with no records
    ''' still prints a TOTAL row of zeros and "$ 0.00".
    ''' </summary>
    Private Sub CreateDetailInvoice(ByVal myDocument As Document, ByVal dtInformation As DataTable)
        Dim PdfTbl As New PdfPTable(6)
        Dim dm As New DataManagerAccounting(connString)
        PdfTbl.SetWidths({80, 120, 100, 80, 100, 100})

        PdfTbl.TotalWidth = 750

        Dim Font12Bold As New Font(Font.HELVETICA, 12, Font.BOLD)
        Dim Criteria1 = {
                         New PdfPCell(New Phrase("Code", New Font(Font12Bold))),
                         New PdfPCell(New Phrase("Description", New Font(Font12Bold))),
                         New PdfPCell(New Phrase("Cube/Box-Qty", New Font(Font12Bold))),
                         New PdfPCell(New Phrase("Qty", New Font(Font12Bold))),
                         New PdfPCell(New Phrase("Cost", New Font(Font12Bold))),
                         New PdfPCell(New Phrase("Total", New Font(Font12Bold)))}
        Criteria1(0).HorizontalAlignment = Element.ALIGN_LEFT
        Criteria1(1).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria1(2).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria1(3).HorizontalAlignment = Element.ALIGN_RIGHT
        Criteria1(4).HorizontalAlignment = Element.ALIGN_RIGHT
        Criteria1(5).HorizontalAlignment = Element.ALIGN_RIGHT
        Criteria1(0).Border = 2
        Criteria1(1).Border = 2
        Criteria1(2).Border = 2
        Criteria1(3).Border = 2
        Criteria1(4).Border = 2
        Criteria1(5).Border = 2
        Dim row1 As PdfPRow = New PdfPRow(Criteria1)
        PdfTbl.Rows.Add(row1)

        Dim Font10 As New Font(Font.HELVETICA, 10, Font.NORMAL)
        Dim Criteria2() As PdfPCell
        Dim invoice As String = dtInformation.Rows(0)("Invoice")
        Dim dt = dm.GetAlreZaInvoiceTotals(invoice)
        Dim TotalBox As Decimal
        Dim TotalQty As Decimal
        Dim total As Decimal
        ' Each row adds its boxes, quantity and line total to the running sums. Unit cost is only
        ' displayed, never summed.
        For Each r As DataRow In dt.Rows
            Dim slot = r("slot").ToString.Trim
            Dim description = r("Description").ToString.Trim
            Dim box = Convert.ToDecimal(r("TotalBoxes"))
            Dim qty = Convert.ToDecimal(r("TotalQty"))
            Dim cost = Convert.ToDecimal(r("TotalCost"))
            Dim summtotal = Convert.ToDecimal(r("sumTotal"))


            Criteria2 = {
                             New PdfPCell(New Phrase(slot, New Font(Font10))),
                             New PdfPCell(New Phrase(description, New Font(Font10))),
                             New PdfPCell(New Phrase(box.ToString, New Font(Font10))),
                             New PdfPCell(New Phrase(qty.ToString, New Font(Font10))),
                             New PdfPCell(New Phrase("$ " + cost.ToString("#0.00"), New Font(Font10))),
                             New PdfPCell(New Phrase("$ " + summtotal.ToString("#0.00"), New Font(Font10)))
                         }
            Criteria2(0).HorizontalAlignment = Element.ALIGN_LEFT
            Criteria2(1).HorizontalAlignment = Element.ALIGN_LEFT
            Criteria2(2).HorizontalAlignment = Element.ALIGN_CENTER
            Criteria2(3).HorizontalAlignment = Element.ALIGN_RIGHT
            Criteria2(4).HorizontalAlignment = Element.ALIGN_RIGHT
            Criteria2(5).HorizontalAlignment = Element.ALIGN_RIGHT
            Criteria2(0).Border = 0
            Criteria2(1).Border = 0
            Criteria2(2).Border = 0
            Criteria2(3).Border = 0
            Criteria2(4).Border = 0
            Criteria2(5).Border = 0
            TotalBox = TotalBox + box
            TotalQty = TotalQty + qty
            total = total + summtotal
            row1 = New PdfPRow(Criteria2)
            PdfTbl.Rows.Add(row1)
            PdfTbl.SpacingAfter = 12

        Next

        ' The Cost cell in the totals row is left blank because unit costs are not added up.
        Criteria2 = {
                            New PdfPCell(New Phrase("", New Font(Font12Bold))),
                             New PdfPCell(New Phrase("TOTAL", New Font(Font12Bold))),
                             New PdfPCell(New Phrase(TotalBox.ToString, New Font(Font12Bold))),
                             New PdfPCell(New Phrase(TotalQty.ToString, New Font(Font12Bold))),
                             New PdfPCell(New Phrase("", New Font(Font12Bold))),
                             New PdfPCell(New Phrase("$ " + total.ToString("#,##0.00"), New Font(Font12Bold)))
                         }
        Criteria2(0).HorizontalAlignment = Element.ALIGN_LEFT
        Criteria2(1).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria2(2).HorizontalAlignment = Element.ALIGN_CENTER
        Criteria2(3).HorizontalAlignment = Element.ALIGN_RIGHT
        Criteria2(4).HorizontalAlignment = Element.ALIGN_RIGHT
        Criteria2(5).HorizontalAlignment = Element.ALIGN_RIGHT
        Criteria2(0).Border = 0
        Criteria2(1).Border = 0
        Criteria2(2).Border = 0
        Criteria2(3).Border = 0
        Criteria2(4).Border = 0
        Criteria2(5).Border = 0

        row1 = New PdfPRow(Criteria2)
        PdfTbl.Rows.Add(row1)
        myDocument.Add(PdfTbl)
    End Sub
#End Region
End Class
#End Region

' Reads printer models and label command scripts from SQL Server, builds label command text for
' shipping boxes and UPC tags, and sends that text to a printer. PrintShippingLabels gathers
' work-order, company, customer and box rows. It then either fills the per-printer-model template
' from GetShippingLabelTemplate or composes built-in command lines, and passes the joined text to
' PrintLabels. GetUPCText does the same for UPC tags, using GetUPCLabelTemplate or a built-in
' layout chosen by UPC type. Printing goes through the Windows spooler API, or through a TCP
' socket for hex scripts. Queries use the base class connection string, on a SqlConnection built
' in the method or through the base helpers GetDataTable, GetScalar and ExecuteProcedureDataSet.
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports System.Net.Sockets

''' <summary>
''' Every instance needs a connection string. PrintShippingLabels also builds further manager
''' objects from the same dbCnnString, so all of its lookups run against one database.
''' </summary>
Public Class DataManagerPrinting
    Inherits DataManagerCommon

#Region "Print - Shared Functions"

    ''' <summary>
    ''' Holds one row of tblPrinterModels as read by GetPrinterModel or GetPrinterModels(Integer).
    ''' In the template path of GetUPCText, StartSymbol, QuantitySymbol and EndSymbol are wrapped
    ''' around the filled template, with the quantity placed between the last two.
    ''' </summary>
    Public Class PrinterModel

        ''' <summary>
        ''' Id starts at -1 and keeps that value until a database row is read into the instance.
        ''' </summary>
        Public Sub New()

            Me.Id = -1

        End Sub

        Public Id As Integer
        Public Name As String
        ''' <summary>
        ''' StartSymbol, EndSymbol and QuantitySymbol are set to Nothing when their columns are
        ''' NULL. String concatenation in GetUPCText then adds nothing for them.
        ''' </summary>
        Public StartSymbol As String
        Public EndSymbol As String
        Public QuantitySymbol As String

    End Class
    ''' <summary>
    ''' Matches the level-1 document info layout that StartDocPrinter takes ByRef. The Declare
    ''' statements carry no charset keyword, so these strings marshal as ANSI, which matches the
    ''' A-suffixed entry points used below.
    ''' </summary>
    Private Structure DOC_INFO_1
        Public pDocName As String
        Public pOutputFile As String
        Public pDatatype As String
    End Structure
    ''' <summary>
    ''' These spooler calls must run nested in this order: OpenPrinter, StartDocPrinter,
    ''' StartPagePrinter, WritePrinter, EndPagePrinter, EndDocPrinter, ClosePrinter. Print and
    ''' PrintLabels both follow that order. StartDocPrinter returns a job id, or zero on failure,
    ''' and the others return nonzero on success.
    ''' </summary>
    Private Declare Function StartDocPrinter Lib "winspool.drv" Alias "StartDocPrinterA" (ByVal hPrinter As IntPtr, ByVal Level As Integer, ByRef pDocInfo As DOC_INFO_1) As Integer
    Private Declare Function StartPagePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Integer
    ''' <summary>
    ''' pBuf is a String marshalled as ANSI, so each character goes out as one byte of the system
    ''' code page. cdBuf is passed the character count.
    ''' </summary>
    Private Declare Function WritePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr, ByVal pBuf As String, ByVal cdBuf As Integer, ByRef pcWritten As Integer) As Integer
    Private Declare Function EndDocPrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Integer
    Private Declare Function EndPagePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Integer
    ''' <summary>
    ''' pDefault is declared as Integer and passed 0, which reaches the API as a null pointer, so
    ''' the printer is opened with its default settings.
    ''' </summary>
    Private Declare Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" (ByVal pPrinterName As String, ByRef phPrinter As IntPtr, ByVal pDefault As Integer) As Integer
    Private Declare Function ClosePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Integer
    ''' <summary>
    ''' Sends Text to the named Windows printer as one spool job of one page. The result is False
    ''' when OpenPrinter returns zero or when any call throws. The return values of the later calls
    ''' are stored in lngRet or JobId and never compared, so True only means the whole sequence ran
    ''' without an exception.
    ''' </summary>
    Public Function Print(ByVal PrinterName As String, ByVal Text As String) As Boolean

        Dim hPrinter As IntPtr
        Dim lngRet As Integer
        Try
            lngRet = OpenPrinter(PrinterName, hPrinter, 0)
            ' lngRet is an Integer, and False converts to 0 for this comparison. The test is
            ' therefore true when OpenPrinter reports failure by returning zero, and no handle
            ' exists yet at that point.
            If lngRet = False Then Return False


            Dim DocInfo As DOC_INFO_1
            Dim JobId As Integer
            Dim BytesWritten As Integer

            ' pDocName is the job name shown in the spool queue. A Nothing pOutputFile sends the
            ' job to the printer rather than to a file, and a Nothing pDatatype leaves the data
            ' type to the spooler's default for that printer.
            DocInfo.pDocName = "MyDoc"
            DocInfo.pOutputFile = Nothing
            DocInfo.pDatatype = Nothing

            JobId = StartDocPrinter(hPrinter, 1, DocInfo)
            lngRet = StartPagePrinter(hPrinter)

            ' Len returns 0 for a Nothing string, so a Nothing Text is written with a byte count
            ' of zero.
            lngRet = WritePrinter(hPrinter, Text, Len(Text), BytesWritten)
            lngRet = EndPagePrinter(hPrinter)
            lngRet = EndDocPrinter(hPrinter)
            lngRet = ClosePrinter(hPrinter)

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' The network Print overload calls this to turn a script written as hex digits into the raw
    ''' bytes written to the socket.
    ''' </summary>
    Public Function ConvertStringToHex(ByVal hexString As String) As Byte()

        ' Each pair of bare hex digits, with no "0x" prefix, becomes one byte in the same order,
        ' so "0A1B" becomes 0A 1B.
        Dim byteArray(hexString.Length \ 2 - 1) As Byte
        ' The array length is Length \ 2 by integer division, so an odd trailing digit is dropped:
        ' "0A1" yields the single byte 0A. An empty string gives an upper bound of -1, which is an
        ' empty array, so the loop never runs. A Nothing argument throws NullReferenceException.
        For i As Integer = 0 To byteArray.Length - 1
            ' Convert.ToByte with base 16 accepts upper or lower case letters. A pair that is not
            ' hex, such as "G1" or one containing a space, throws FormatException out of the
            ' method.
            byteArray(i) = Convert.ToByte(hexString.Substring(i * 2, 2), 16)
        Next

        Return byteArray
    End Function

    ''' <summary>
    ''' With Base 16 the whole CommandScript is decoded as hex and written to Ip:Port in one Write
    ''' call. The function has no As clause, so its type is Object, and since no value is ever
    ''' assigned, callers receive Nothing.
    ''' </summary>
    Public Function Print(ByVal Ip As String, ByVal Port As Integer, ByVal Base As Integer, ByVal CommandScript As String)
        ' The socket receives the bytes from ConvertStringToHex. The TcpClient
        ' constructor connects immediately, and connection errors reach the caller.
        If Base = 16 Then
            'NETWORK PRINTER, Binary data converted to hex
            Dim objTcpClient = New TcpClient(Ip, Port)
            Try
                ' The hex conversion runs after the connection is made, so a malformed script
                ' throws while the socket is already open; the Finally still closes it.
                Dim HexValue = ConvertStringToHex(CommandScript)
                Dim objNetworkStream As NetworkStream = objTcpClient.GetStream()
                objNetworkStream.Write(HexValue, 0, HexValue.Length)
            Finally
                ' Closing the TcpClient also closes the NetworkStream obtained from it, so the
                ' stream needs no separate disposal.
                objTcpClient.Close()
            End Try
        Else
            'LOCAL PRINTER

        End If


    End Function
#End Region

    ''' <summary>
    ''' Hands the connection string to DataManagerCommon, which exposes it as dbCnnString for every
    ''' query in this class.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

    ''' <summary>
    ''' Loads one printer model by id through a data reader and copies its columns into a new
    ''' PrinterModel. Only the first row is read. Name is assigned without a DBNull test, while the
    ''' three symbol columns map NULL to Nothing.
    ''' </summary>
    Public Function GetPrinterModel(ByVal PrinterModelId As Integer) As PrinterModel

        Dim strSQL As String = ""
        Dim dbConnection As SqlConnection = New SqlConnection(MyBase.dbCnnString)
        Dim Comm As New SqlCommand
        Dim dr As SqlDataReader

        Dim PrinterModel As New PrinterModel

        strSQL = "SELECT * FROM tblPrinterModels "
        ' PrinterModelId is an Integer, so the text appended to the query can only be digits with
        ' an optional minus sign.
        strSQL = strSQL & " WHERE PrinterModelId = " & PrinterModelId.ToString

        Comm.Connection = dbConnection
        Comm.Connection.Open()

        Comm.CommandType = CommandType.Text
        Comm.CommandText = strSQL

        dr = Comm.ExecuteReader

        Try

            ' The Boolean returned by Read is not tested. If no row matched, the
            ' dr("PrinterModelId") read on the next line throws InvalidOperationException, which
            ' reaches the caller through the Catch.
            dr.Read()

            PrinterModel.Id = dr("PrinterModelId")
            PrinterModel.Name = dr("Name")

            If dr("StartSymbol") Is DBNull.Value Then
                PrinterModel.StartSymbol = Nothing
            Else
                PrinterModel.StartSymbol = dr("StartSymbol")
            End If

            If dr("EndSymbol") Is DBNull.Value Then
                PrinterModel.EndSymbol = Nothing
            Else
                PrinterModel.EndSymbol = dr("EndSymbol")
            End If

            If dr("QuantitySymbol") Is DBNull.Value Then
                PrinterModel.QuantitySymbol = Nothing
            Else
                PrinterModel.QuantitySymbol = dr("QuantitySymbol")
            End If


        Catch ex As Exception
            Throw ex
        Finally
            If dr IsNot Nothing AndAlso dr.IsClosed = False Then
                dr.Close()
            End If
            dbConnection.Close()
            dbConnection.Dispose()
            Comm.Dispose()
        End Try

        Return PrinterModel

    End Function

    ''' <summary>
    ''' Returns every row and column of tblPrinterModels. SqlDataAdapter.Fill opens the closed
    ''' connection itself and closes it again, so the Finally only has to release it. An empty table
    ''' gives a DataTable that has columns but no rows.
    ''' </summary>
    Public Function GetPrinterModels() As DataTable

        Dim strSQL As String = ""
        Dim dbConnection As SqlConnection = New SqlConnection(MyBase.dbCnnString)
        Dim dtAdapter As New SqlDataAdapter

        Dim dt As New DataTable
        Dim PrinterModel As New PrinterModel


        strSQL = "SELECT * FROM tblPrinterModels "

        dtAdapter = New SqlDataAdapter(strSQL, dbConnection)

        Try
            dtAdapter.Fill(dt)

        Catch ex As Exception
            Throw ex
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try

        Return dt

    End Function
    ''' <summary>
    ''' Returns the command script stored for one printer model and shipping label type. ISNULL
    ''' turns a NULL Script into an empty string, and CStr leaves the Nothing that ExecuteScalar
    ''' returns for a missing row as Nothing. In both cases IsDBNull is False and that value is
    ''' returned. PrintShippingLabels tests the result with &lt;&gt; "", which VB evaluates as False
    ''' for both Nothing and empty, so both cases lead it to the built-in layouts.
    ''' </summary>
    Public Function GetShippingLabelTemplate(ByVal PrinterModelId As Integer, ByVal ShippingLabelId As Integer) As String

        Dim strSQL As String = ""
        Dim dbConnection As SqlConnection = New SqlConnection(MyBase.dbCnnString)
        Dim Comm As New SqlCommand
        Dim si As String = ""

        Dim obj As Object

        strSQL = "SELECT ISNULL(Script,'') FROM tblShippingLabelPrinterModelScripts "
        ' Both ids are Integers, so the concatenated WHERE clause holds only numeric literals.
        strSQL = strSQL & " WHERE PrinterModelId = " & PrinterModelId.ToString & " AND ShippingLabelId = " & ShippingLabelId.ToString

        Comm.Connection = dbConnection
        Comm.Connection.Open()

        Try
            Comm.CommandType = CommandType.Text
            Comm.CommandText = strSQL

            obj = CStr(Comm.ExecuteScalar)

            If IsDBNull(obj) = False Then
                si = obj
            Else
                Throw New Exception("The Printer script is null or not existing.")
            End If

        Catch ex As Exception
            Throw ex
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
            Comm.Dispose()
        End Try

        Return si

    End Function
    ''' <summary>
    ''' Returns the Name of one shipping label type. ExecuteScalar reads the first column of the
    ''' first row, and when no row matches it returns Nothing, which is passed back unchanged.
    ''' </summary>
    Public Function GetShippingLabelName(ByVal ShippingLabelId As Integer) As String

        Dim strSQL As String = ""
        Dim dbConnection As SqlConnection = New SqlConnection(MyBase.dbCnnString)
        Dim Comm As New SqlCommand
        Dim si As String = String.Empty

        strSQL = "SELECT Name FROM tblShippingLabels "
        strSQL = strSQL & "WHERE ShippingLabelId = " & ShippingLabelId.ToString


        Comm.Connection = dbConnection
        Comm.Connection.Open()

        Try
            Comm.CommandType = CommandType.Text
            Comm.CommandText = strSQL
            si = Comm.ExecuteScalar

        Catch ex As Exception
            Throw ex
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
            Comm.Dispose()
        End Try


        Return si

    End Function
    ''' <summary>
    ''' Returns the integration-code script for one printer model and inventory label, or an empty
    ''' string when that column is NULL. Both ids are sent as Int parameters. A call with only two
    ''' arguments binds to the two-parameter overload below, because VB prefers a candidate that
    ''' omits no optional parameter. Reaching this overload therefore needs the third argument
    ''' written out.
    ''' </summary>
    Public Function GetInventoryLabelTemplate(ByVal PrinterModelId As Integer, InventoryLabelId As Integer, Optional IntegrationCodeOnInventoryLabel As Boolean = False) As String

        Dim strSQL As String = ""
        Dim dbConnection As SqlConnection = New SqlConnection(MyBase.dbCnnString)
        Dim Comm As New SqlCommand
        Dim si As String = ""

        strSQL = "SELECT ISNULL(ScriptIntegrationCodeOnInventoryLabel,'') FROM tblInventoryLabelPrinterModelScripts WHERE PrinterModelId = @PrinterModelId AND InventoryLabelId = @InventoryLabelId"

        Comm.Connection = dbConnection
        Comm.Connection.Open()

        Try
            Comm.CommandType = CommandType.Text
            Comm.CommandText = strSQL
            Comm.Parameters.Add("@PrinterModelId", SqlDbType.Int).Value = PrinterModelId
            Comm.Parameters.Add("@InventoryLabelId", SqlDbType.Int).Value = InventoryLabelId
            ' When no row matches, ExecuteScalar returns Nothing and si becomes Nothing. ISNULL
            ' only covers a row that exists but has a NULL column.
            si = Comm.ExecuteScalar

        Catch ex As Exception
            Throw ex
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
            Comm.Dispose()
        End Try

        Return si
    End Function

    ''' <summary>
    ''' Returns the general Script column from the same inventory script table. A NULL Script comes
    ''' back as an empty string, and a missing row comes back as Nothing.
    ''' </summary>
    Public Function GetInventoryLabelTemplate(ByVal PrinterModelId As Integer, InventoryLabelId As Integer) As String

        Dim strSQL As String = ""
        Dim dbConnection As SqlConnection = New SqlConnection(MyBase.dbCnnString)
        Dim Comm As New SqlCommand
        Dim si As String = ""

        strSQL = "SELECT ISNULL(Script,'') FROM tblInventoryLabelPrinterModelScripts "
        strSQL = strSQL & " WHERE PrinterModelId = " & PrinterModelId.ToString & " AND InventoryLabelId = " & InventoryLabelId.ToString

        Comm.Connection = dbConnection
        Comm.Connection.Open()

        Try
            Comm.CommandType = CommandType.Text
            Comm.CommandText = strSQL
            si = Comm.ExecuteScalar

        Catch ex As Exception
            Throw ex
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
            Comm.Dispose()
        End Try

        Return si
    End Function
    ''' <summary>
    ''' Returns the UPC label template for one printer model and UPC type. GetUPCText(PrinterModel,
    ''' ...) calls it and falls back to its built-in layouts when the result is empty or Nothing.
    ''' </summary>
    Public Function GetUPCLabelTemplate(ByVal PrinterModelId As Integer, ByVal UPCLabelId As Integer) As String

        Dim strSQL As String = ""
        Dim dbConnection As SqlConnection = New SqlConnection(MyBase.dbCnnString)
        Dim Comm As New SqlCommand
        Dim si As String = ""

        strSQL = "SELECT ISNULL(Script,'') FROM tblUPCLabelPrinterModelScripts "
        strSQL = strSQL & " WHERE PrinterModelId = " & PrinterModelId.ToString & " AND UPCLabelId = " & UPCLabelId.ToString

        Comm.Connection = dbConnection
        Comm.Connection.Open()

        Try
            Comm.CommandType = CommandType.Text
            Comm.CommandText = strSQL
            si = Comm.ExecuteScalar

        Catch ex As Exception
            Throw ex
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
            Comm.Dispose()
        End Try

        Return si

    End Function
    ''' <summary>
    ''' Returns the packing-zone label script held on the printer model row itself. The result is
    ''' empty when the column is NULL and Nothing when the id has no row.
    ''' </summary>
    Public Function GetPackingZoneLabelTemplate(ByVal PrinterModelId As Integer) As String

        Dim strSQL As String = ""
        Dim dbConnection As SqlConnection = New SqlConnection(MyBase.dbCnnString)
        Dim Comm As New SqlCommand
        Dim si As String = ""

        strSQL = "SELECT ISNULL(PackingZoneLabelScript,'') FROM tblPrinterModels "
        strSQL = strSQL & " WHERE PrinterModelId = " & PrinterModelId.ToString

        Comm.Connection = dbConnection
        Comm.Connection.Open()

        Try
            Comm.CommandType = CommandType.Text
            Comm.CommandText = strSQL
            si = Comm.ExecuteScalar

        Catch ex As Exception
            Throw ex
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
            Comm.Dispose()
        End Try

        Return si
    End Function

    ''' <summary>
    ''' Same lookup as GetPackingZoneLabelTemplate, but on the EmployeeLabelScript column of the
    ''' printer model row.
    ''' </summary>
    Public Function GetEmployeeLabelTemplate(ByVal PrinterModelId As Integer) As String

        Dim strSQL As String = ""
        Dim dbConnection As SqlConnection = New SqlConnection(MyBase.dbCnnString)
        Dim Comm As New SqlCommand
        Dim si As String = ""

        strSQL = "SELECT ISNULL(EmployeeLabelScript,'') FROM tblPrinterModels "
        strSQL = strSQL & " WHERE PrinterModelId = " & PrinterModelId.ToString

        Comm.Connection = dbConnection
        Comm.Connection.Open()

        Try
            Comm.CommandType = CommandType.Text
            Comm.CommandText = strSQL
            si = Comm.ExecuteScalar

        Catch ex As Exception
            Throw ex
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
            Comm.Dispose()
        End Try

        Return si
    End Function
    ''' <summary>
    ''' Lists the names of the printers installed on the machine running this code, in the order
    ''' PrinterSettings.InstalledPrinters yields them. ReDim Preserve grows the array by one slot
    ''' per name, so three printers give indexes 0 to 2. With no printers installed the loop never
    ''' runs, and list is returned as Nothing rather than as an empty array.
    ''' </summary>
    Public Shared Function GetPrintersInstalled() As String()

        Dim list() As String
        Dim Count As Integer = 0
        Dim CurrentPrinter As String

        For Each CurrentPrinter In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            ReDim Preserve list(Count)
            list(Count) = CurrentPrinter
            Count += 1
        Next

        Return list

    End Function
    ''' <summary>
    ''' Turns the readable tags &lt;ESC&gt;, &lt;STX&gt; and &lt;ETX&gt; into the control characters
    ''' 27, 2 and 3. The inserted characters can never form another tag, so the order of the three
    ''' replacements does not change the result. A Nothing Text throws NullReferenceException.
    ''' </summary>
    Shared Function ReplaceSpecialChars(ByVal Text As String) As String

        Text = Text.Replace("<ESC>", Chr(27))
        Text = Text.Replace("<STX>", Chr(2))
        Text = Text.Replace("<ETX>", Chr(3))

        Return Text

    End Function

    ''' <summary>
    ''' Returns ZoneId and Name for every row of the named dbo table, where ZoneId is that table's
    ''' primary-key column. The key column name is read from INFORMATION_SCHEMA on the connection
    ''' opened here, and the row query then goes through GetDataTable. For a table with no primary
    ''' key, ExecuteScalar returns Nothing and the Replace call on it throws NullReferenceException.
    ''' </summary>
    Public Function GetSpecificationZones(ByVal TableName As String) As DataTable

        Dim strSQL As String
        Dim strColumnName As String
        Dim dt As New DataTable
        Dim dbConnection As SqlConnection = New SqlConnection(MyBase.dbCnnString)
        Dim Comm As New SqlCommand

        dbConnection.Open()

        Try
            Comm.Connection = dbConnection

            'Get the Primary Key
            strSQL = "  SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE "
            ' The subquery must yield a single constraint name. A table has at most one primary
            ' key, and TABLE_SCHEMA = 'dbo' keeps same-named tables in other schemas out. For a
            ' key spanning several columns, ExecuteScalar returns only the first row, and with no
            ' ORDER BY which column that is has no defined order.
            strSQL = strSQL & " WHERE CONSTRAINT_NAME = (SELECT CONSTRAINT_NAME FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS "
            strSQL = strSQL & " WHERE TABLE_NAME = @TableName AND TABLE_SCHEMA = 'dbo' AND CONSTRAINT_TYPE = 'PRIMARY KEY') "
            Comm.CommandText = strSQL
            ' TableName is sent as a parameter here. A Nothing value is sent as an empty string,
            ' which matches no table.
            Comm.Parameters.AddWithValue("@TableName", If(TableName, ""))

            strColumnName = Comm.ExecuteScalar

            ' Identifiers cannot be passed as parameters, so both names are bracket-quoted with
            ' each ] doubled: a table named Zones]A becomes [Zones]]A]. The table must also have a
            ' column called Name.
            strSQL = " SELECT [" & strColumnName.Replace("]", "]]") & "] AS ZoneId, Name FROM [" & TableName.Replace("]", "]]") & "]"

            dt = GetDataTable(strSQL)

        Catch ex As Exception
            Throw ex
        Finally
            dbConnection.Close()
            Comm.Dispose()
            dbConnection.Dispose()
        End Try

        Return dt

    End Function
    ''' <summary>
    ''' Returns every row and column of the local services engine table through the base
    ''' GetDataTable helper.
    ''' </summary>
    Public Function GetJalriNoLocalServicesEngine() As DataTable

        Dim strSQL As String
        Dim strColumnName As String
        Dim dt As New DataTable
        Dim dbConnection As SqlConnection = New SqlConnection(MyBase.dbCnnString)
        Dim Comm As New SqlCommand

        dbConnection.Open()

        Try
            Comm.Connection = dbConnection

            strSQL = " SELECT * FROM tblJalriNoLocalServicesEngine"
            dt = GetDataTable(strSQL)

        Catch ex As Exception
            Throw ex
        Finally
            dbConnection.Close()
            Comm.Dispose()
            dbConnection.Dispose()
        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Returns the storage-zone rows linked to one printing task. The Integer id keeps the WHERE
    ''' clause numeric.
    ''' </summary>
    Public Function GetPrintingAndStorageZones(PrintingTaskId As Integer) As DataTable

        Dim strSQL As String

        strSQL = "  Select * FROM tblPrintingTaskAndStorageZones "
        strSQL &= " WHERE PrintingTaskId = " & PrintingTaskId.ToString
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Returns the script of the first row matching a post-harvest reception label id, or an empty
    ''' string when Script is NULL. The id arrives as a String, and AddWithValue types the parameter
    ''' from that String. When no row matches, si becomes Nothing. No printer model narrows the
    ''' search, so if rows exist for several models, whichever the server returns first is used.
    ''' </summary>
    Public Function GetPostHarvestLabelPrinterModelScripts(PostHarvestReceptionLabelId As String) As String

        Dim strSQL As String = "", si As String = "", dbConnection As SqlConnection = New SqlConnection(MyBase.dbCnnString), Comm As New SqlCommand

        strSQL = "Select ISNULL(Script,'') FROM tblPostHarvestLabelPrinterModelScripts "
        strSQL &= " WHERE PostHarvestReceptionLabelId = @PostHarvestReceptionLabelId"

        Comm.Connection = dbConnection
        Comm.Connection.Open()

        Try

            Comm.CommandType = CommandType.Text
            Comm.CommandText = strSQL
            Comm.Parameters.AddWithValue("@PostHarvestReceptionLabelId", PostHarvestReceptionLabelId)
            si = Comm.ExecuteScalar

        Catch ex As Exception
            Throw ex
        Finally

            dbConnection.Close()
            dbConnection.Dispose()
            Comm.Dispose()

        End Try

        Return si

    End Function

    ''' <summary>
    ''' Looks up a reception label's id by its Name. ExecuteScalar returns only the first selected
    ''' column, PostHarvestReceptionLabelId. With no match it returns Nothing, which the conversion
    ''' to Integer turns into 0, so 0 means not found. A Nothing name is searched as an empty
    ''' string.
    ''' </summary>
    Public Function GetPostHarvestReceptionLabelId(PostHarvestReceptionLabelsName As String) As Integer

        Dim strSQL As String = ""
        Dim dbConnection As SqlConnection = New SqlConnection(MyBase.dbCnnString)
        Dim Comm As New SqlCommand
        Dim intPostHarvestReceptionLabelId As Integer

        strSQL = "SELECT PostHarvestReceptionLabelId, Name FROM tblPostHarvestReceptionLabels "
        strSQL &= " WHERE Name = @Name"

        Comm.Connection = dbConnection
        Comm.Connection.Open()

        Try

            Comm.CommandType = CommandType.Text
            Comm.CommandText = strSQL
            Comm.Parameters.AddWithValue("@Name", If(PostHarvestReceptionLabelsName, ""))
            intPostHarvestReceptionLabelId = Comm.ExecuteScalar

        Catch ex As Exception
            Throw ex
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
            Comm.Dispose()
        End Try

            Return intPostHarvestReceptionLabelId

    End Function

    ''' <summary>
    ''' Returns the trimmed script for one reception label name and printer model, joining the
    ''' script table to the label table by id. The name is quoted with each ' doubled, so Rose's is
    ''' sent as 'Rose''s', and a Nothing name becomes ''. When no row matches or Script is NULL, the
    ''' empty string set at the start is returned.
    ''' </summary>
    Public Function GetPostHarvestLabelPrinterModelScript(PostharvestReceptionLabelName As String, PrinterModelId As Integer) As String

        Dim sqlText = String.Empty,
            ret = String.Empty

        ' Clause SELECT
        sqlText = "SELECT Script FROM tblPostHarvestLabelPrinterModelScripts"

        ' Clause JOIN
        sqlText += " INNER JOIN tblPostharvestReceptionLabels ON tblPostHarvestLabelPrinterModelScripts.PostHarvestReceptionLabelId = tblPostharvestReceptionLabels.PostHarvestReceptionLabelId"

        ' Claussule WHERE
        sqlText += " WHERE Name = '" & If(PostharvestReceptionLabelName, "").Replace("'", "''") & "' AND PrinterModelId = " & PrinterModelId.ToString()

        Try
            Dim obj As Object = GetScalar(sqlText)

            If obj IsNot Nothing AndAlso obj IsNot DBNull.Value Then
                ret = CStr(obj).Trim()
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return ret


    End Function
#Region "Print Work orders"


    ''' <summary>
    ''' Returns work order, order, order line, customer and carrier columns for one production
    ''' work-order line. The final ON clause binds the whole group of tblOrders, tblOrderLines,
    ''' qryCustomers and tblCarriers to the work-order line. Every join is INNER, so a line whose
    ''' order lacks a customer or carrier row yields no row at all.
    ''' </summary>
    Public Function GetWorkOrder(ProductionWorkOrderLineId As Integer) As DataTable

        Dim strSQL As String

        strSQL = " SELECT tblProductionWorkOrders.ProductionWorkOrderId as WorkOrderId, qryCustomers.CompanyId, tblProductionWorkOrders.EmployeeId, "
        strSQL &= " ISNULL(tblProductionWorkOrders.Employee, tblProductionWorkOrders.ProductionGroup) AS Employee, tblProductionWorkOrders.DateAssigned, tblProductionWorkOrders.PaymentTypeId, "
        strSQL &= " tblProductionWorkOrders.MainTaskId, tblProductionWorkOrders.AdditionalTasks, tblProductionWorkOrders.ProductionGroupId, "
        strSQL &= " tblProductionWorkOrders.DateFinished, tblProductionWorkOrders.BoxesToProduce as Boxes, tblOrders.OrderId, tblOrders.InvoiceId, "
        ' Missing UPC, pull date and retail price values come back as '-'. PrintShippingLabels
        ' treats that marker like an empty value when it chooses between the box-level and
        ' line-level columns.
        strSQL &= " ISNULL(tblOrderLines.UPCBox, '-') AS UPCBox, ISNULL(tblOrderLines.PullDateBox, '-') AS PullDateBox, ISNULL(tblOrderLines.RetailPriceBox, '-') "
        strSQL &= " AS RetailPriceBox, tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate, tblOrders.CarrierId, qryCustomers.Name AS Customer, "
        strSQL &= " ISNULL(qryCustomers.Address, '') AS Address, ISNULL(qryCustomers.City, '') AS City, ISNULL(qryCustomers.State, '') AS State, "
        strSQL &= " ISNULL(qryCustomers.ZipCode, '') AS ZipCode, tblCarriers.ShortName AS Carrier, tblOrderLines.ProductId, tblOrderLines.RecipeId, "
        strSQL &= " tblOrderLines.Name, tblOrderLines.BoxCode, tblOrderLines.Slot, ISNULL(tblOrderLines.UPCName, '-') AS UPCName, ISNULL(tblOrderLines.UPC, '-') "
        strSQL &= " AS UPC, ISNULL(tblOrderLines.PullDate, '-') AS PullDate, ISNULL(tblOrderLines.RetailPrice, '-') AS RetailPrice, tblOrderLines.Boxes AS LineBoxes, "
        strSQL &= " tblOrderLines.Pack, tblOrderLines.UPCType, tblOrderLines.BoxesAssigned, tblOrderLines.IsCombo, tblProductionWorkOrders.Comments, "
        strSQL &= " tblOrderLines.VendorCode, tblOrderLines.ExternalSequenceNumber, tblOrderLines.OriginalRecipeId, tblOrderLines.OriginalRecipeIsCombo,"
        ' This correlated subquery must find at most one product whose Code equals the line's
        ' OriginalRecipeId. More than one match makes SQL Server raise an error for the whole
        ' query, and no match gives NULL.
        strSQL &= " (SELECT ProductTypeId FROM qryAllProducts"
        strSQL &= " WHERE (Code = tblOrderLines.OriginalRecipeId)) AS OriginalProductId, tblOrderLines.Comments AS OrderLineComments, tblOrderLines.Bunches, "
        strSQL &= " tblOrderLines.VendorCode AS Expr1, tblOrderLines.FoodCode, tblProductionWorkOrders.TotalPaymentAmount, tblOrderLines.LineId"
        strSQL &= " FROM tblProductionWorkOrderLines INNER JOIN"
        strSQL &= " tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId INNER JOIN"
        strSQL &= " tblOrders INNER JOIN"
        strSQL &= " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId INNER JOIN"
        strSQL &= " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId INNER JOIN"
        strSQL &= " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId ON tblProductionWorkOrderLines.OrderLineId = tblOrderLines.LineId"
        strSQL &= " WHERE (tblProductionWorkOrderLines.ProductionWorkOrderLineId = " & ProductionWorkOrderLineId.ToString & ")"

        Return GetDataTable(strSQL)


    End Function
    ''' <summary>
    ''' Builds and prints shipping labels for every box of a work order. It loads the order's total
    ''' boxes, the work order's boxes, the sending company and the receiving customer, then picks
    ''' the UPC, pull date and price values. It first composes a built-in label for each box. If a
    ''' template exists for the printer model and label type, that text is replaced by the filled
    ''' template for each box; otherwise label types 7 and 9 use GetShippingLabelPrinterScript. The
    ''' result is True only when text was sent and PrintLabels reports success.
    ''' </summary>
    Public Function PrintShippingLabels(CompanyId As Integer, ServerPath As String, PrinterName As String, drWorkOrder As DataRow) As Boolean

        Dim dtBoxes As New DataTable
        Dim dbConnection As SqlConnection = New SqlConnection(MyBase.dbCnnString)
        Dim dtAdapter As SqlDataAdapter

        Dim DataMgrCustomers = New DataManagerCustomers(dbCnnString)
        ' shippingLabelId is the customer's label type and selects both the template row and the
        ' built-in variations below. Type 8 changes the header lines, 6 relabels the pull date, 0
        ' to 5 each pick a date line, 5 adds a price label, and 7 and 9 use
        ' GetShippingLabelPrinterScript.
        Dim shippingLabelId As Integer = DataMgrCustomers.GetShippingLabelTypeId(drWorkOrder.Item("CustomerId"))
        Dim DataMgrPrinting = New DataManagerPrinting(dbCnnString)
        Dim DataMgrSales = New DataManagerSales(dbCnnString)

        Dim SM As ShippingMode
        Dim IM As InvoicingMode
        Dim LPM As LabelPrintingMode

        ' Only LPM is read afterwards. In ShippingLabel_PONumberPerCustomer mode, ship-to and PO
        ' values come from each box's own customer. In Generic_TextFormatPOInBox mode, the
        ' template's ship-to and PO placeholders are filled once from the work order's customer.
        DataMgrSales.GetOrderModesByLineId(drWorkOrder.Item("LineId"), SM, IM, LPM)

        Dim strSQL As String
        Dim companyName As String
        Dim phoneNumber As String
        Dim street As String
        Dim city As String
        Dim state As String
        Dim zipcode As String

        Dim companyNameShip As String
        Dim phoneNumberShip As String
        Dim streetShip As String
        Dim cityShip As String
        Dim stateShip As String
        Dim zipcodeShip As String

        Dim row As DataRow
        Dim BoxId As Integer
        Dim strSelect As String

        Dim dtBoxes2 As New DataTable
        ' The connection is left closed, so each Fill below opens and closes it, also when it
        ' throws or the method returns early.

        strSelect = "SELECT SUM(Boxes) AS Boxes FROM tblOrderLines WHERE OrderId = " & drWorkOrder.Item("OrderId")
        dtAdapter = New SqlDataAdapter(strSelect, dbConnection)
        ' The SUM covers every line of the order, not just this work-order line, and prints as the
        ' second number of the box count.
        dtAdapter.Fill(dtBoxes2)

        Dim orderBoxes As Integer
        ' SUM over an order with no lines still returns one row, holding NULL. Assigning that
        ' DBNull to the Integer throws, and the bare Catch turns it into a False return before
        ' anything is printed.
        Try
            orderBoxes = dtBoxes2.Rows(0).Item("Boxes")
        Catch
            Return (False)
        End Try

        ' GetBoxesInWorkOrder returns one row per box, carrying that box's customer columns. Each
        ' row later becomes one label, repeated NumberOfLabels times.
        dtBoxes = GetBoxesInWorkOrder(drWorkOrder.Item("ProductionWorkOrderId"))
        strSQL = "SELECT * FROM tblCompanies WHERE CompanyId = " & CompanyId.ToString
        dtAdapter = New SqlDataAdapter(strSQL, dbConnection)
        ' dtBoxes2 is reused: Clear removes the sum row, so after Fill the company row is Rows(0).
        dtBoxes2.Clear()
        dtAdapter.Fill(dtBoxes2)

        Dim DataMgrCompanies As DataManagerCompanies
        DataMgrCompanies = New DataManagerCompanies(dbCnnString)
        Dim srtPrinter As String
        Dim intPinterModelId As Integer

        ' intPinterModelId, as left by this call, chooses which printer model's template is
        ' fetched. The printer actually written to is still the PrinterName argument.
        DataMgrCompanies.GetPrinterByPrintingTask(0, srtPrinter, intPinterModelId, -1)

        ' The company's Name, Address, City, State and ZipCode are read with CStr and no DBNull
        ' test, so a NULL in any of them throws InvalidCastException out of the method. Only
        ' TollFreeNumber may be NULL. A CompanyId with no row throws at Rows(0).
        companyName = CStr(dtBoxes2.Rows(0).Item("Name")).Trim.ToUpper

        If Not dtBoxes2.Rows(0).Item("TollFreeNumber") Is DBNull.Value Then
            phoneNumber = CStr(dtBoxes2.Rows(0).Item("TollFreeNumber")).Trim
        Else
            phoneNumber = ""
        End If
        street = CStr(dtBoxes2.Rows(0).Item("Address")).Trim
        city = CStr(dtBoxes2.Rows(0).Item("City")).Trim
        state = CStr(dtBoxes2.Rows(0).Item("State")).Trim
        zipcode = CStr(dtBoxes2.Rows(0).Item("ZipCode")).Trim

        Dim NumberOfLabels As Integer = 1

        ' NumberOfLabels is the number of identical copies printed per box. The loops below add
        ' copies only when it exceeds 1, so 0 or a negative value still prints one copy.
        NumberOfLabels = DataMgrCustomers.GetShippingLabelsQuantity(drWorkOrder.Item("CustomerId"))

        ' These ship-to values belong to the work order's customer and serve every box, except in
        ' ShippingLabel_PONumberPerCustomer mode, where each box row overrides them.
        strSQL = "SELECT * FROM qryCustomers WHERE CustomerId = " & drWorkOrder.Item("CustomerId")
        dtAdapter = New SqlDataAdapter(strSQL, dbConnection)
        dtBoxes2.Clear()
        dtAdapter.Fill(dtBoxes2)

        companyNameShip = CStr(dtBoxes2.Rows(0).Item("Name")).Trim.ToUpper

        If Not dtBoxes2.Rows(0).Item("Phone") Is DBNull.Value Then
            phoneNumberShip = CStr(dtBoxes2.Rows(0).Item("Phone")).Trim
        Else
            phoneNumberShip = ""
        End If
        If Not dtBoxes2.Rows(0).Item("Address") Is DBNull.Value Then
            streetShip = CStr(dtBoxes2.Rows(0).Item("Address")).Trim
        Else
            streetShip = ""
        End If
        If Not dtBoxes2.Rows(0).Item("City") Is DBNull.Value Then
            cityShip = CStr(dtBoxes2.Rows(0).Item("City")).Trim
        Else
            cityShip = ""
        End If
        If Not dtBoxes2.Rows(0).Item("State") Is DBNull.Value Then
            stateShip = CStr(dtBoxes2.Rows(0).Item("State")).Trim
        Else
            stateShip = ""
        End If
        If Not dtBoxes2.Rows(0).Item("ZipCode") Is DBNull.Value Then
            zipcodeShip = CStr(dtBoxes2.Rows(0).Item("ZipCode")).Trim
        Else
            zipcodeShip = ""
        End If

        ' From here on no connection is used directly; later lookups go through other manager
        ' objects and the base helpers.
        dbConnection.Close()
        dtAdapter.Dispose()
        dbConnection.Dispose()

        Dim lineBoxes As Integer = drWorkOrder.Item("Boxes")
        Dim i As Integer

        ' UPC, PullDate and RetailPrice each take the box-level column unless it is NULL, blank or
        ' '-', and in that case fall back to the line-level column. For example, with UPCBox '-'
        ' and UPC '012345678905', the line value is used.
        Dim UPC As String
        Dim PullDate As String
        Dim RetailPrice As String

        '----------------------------------------------------

        If drWorkOrder.Item("UPCBox") Is DBNull.Value Then   'Esta linea trae un resultado de error en un cliente
            UPC = CStr(drWorkOrder.Item("UPC")).Trim
        Else
            If (CStr(drWorkOrder.Item("UPCBox")).Trim = "" Or CStr(drWorkOrder.Item("UPCBox")).Trim = "-") Then
                UPC = CStr(drWorkOrder.Item("UPC")).Trim
            Else
                UPC = CStr(drWorkOrder.Item("UPCBox")).Trim
            End If
        End If

        If drWorkOrder.Item("PullDateBox") Is DBNull.Value Then
            PullDate = CStr(drWorkOrder.Item("PullDate")).Trim
        Else
            If (CStr(drWorkOrder.Item("PullDateBox")).Trim = "" Or CStr(drWorkOrder.Item("PullDateBox")).Trim = "-") Then
                PullDate = CStr(drWorkOrder.Item("PullDate")).Trim
            Else
                PullDate = CStr(drWorkOrder.Item("PullDateBox")).Trim
            End If
        End If

        If drWorkOrder.Item("RetailPriceBox") Is DBNull.Value Then
            RetailPrice = CStr(drWorkOrder.Item("RetailPrice")).Trim
        Else
            If (CStr(drWorkOrder.Item("RetailPriceBox")).Trim = "" Or CStr(drWorkOrder.Item("RetailPriceBox")).Trim = "-") Then
                RetailPrice = CStr(drWorkOrder.Item("RetailPrice")).Trim
            Else
                RetailPrice = CStr(drWorkOrder.Item("RetailPriceBox")).Trim
            End If
        End If

        'Temporal: para separar las pulldates y upc y precios de los packaders
        Dim arrUPC() As String
        Dim arrRP() As String
        Dim arrPD() As String

        ' A value holding several parts separated by ¦ keeps only the part before the first ¦, so
        ' 'A¦B¦C' becomes 'A'. The same split is applied to RetailPrice and PullDate.
        If UPC.IndexOf("¦") >= 0 Then
            arrUPC = UPC.Split("¦")
            UPC = arrUPC(0)
        End If

        If RetailPrice.IndexOf("¦") >= 0 Then
            arrRP = RetailPrice.Split("¦")
            RetailPrice = arrRP(0)
        End If

        If PullDate.IndexOf("¦") >= 0 Then
            arrPD = PullDate.Split("¦")
            PullDate = arrPD(0)
        End If
        '----------------------------------------------------

        Dim j As Integer
        Dim lines() As Integer
        Dim BoxCodeArmellini As String
        Dim CustomerAccount As String
        Dim ArmelliniCode As String
        Dim ArmelliniBarCode As String

        ' For one carrier, matched by its trimmed name, the carrier's box code and the customer's
        ' account are fetched once before the loop. They are later built into an extra bar code on
        ' every label.
        If (CStr(drWorkOrder.Item("Carrier")).Trim = "ARMELLINI") Then
            Dim carriers As New DataManagerCarriers(dbCnnString)
            BoxCodeArmellini = carriers.GetCarrierBoxCode(CompanyId, CStr(drWorkOrder.Item("BoxCode")).Trim)
            CustomerAccount = carriers.GetCustomerAccount(drWorkOrder.Item("CustomerId"), drWorkOrder.Item("CarrierId"))
        End If

        j = 0
        ' lines gets one slot per box and is filled with the BoxIds in table order;
        ' GetShippingLabelPrinterScript uses it for label types 7 and 9. With no boxes the upper
        ' bound is -1, which gives an empty array, and the loop body never runs.
        ReDim lines(dtBoxes.Rows.Count - 1)

        Dim strText As String = ""
        Dim Text1 As String = ""
        Dim Text2 As String = ""

        For Each row In dtBoxes.Rows
            BoxId = row.Item("BoxId")
            lines(j) = row.Item("BoxId")
            j += 1

            Dim rePONumber As String = ""

            ' In per-customer mode the ship-to fields come from the box row, with NULLs becoming
            ' empty text. The PO number comes from the store order header for this order and the
            ' box's customer, so one work order can carry a different PO number on each box. In
            ' other modes the work order's PONumber is used for every box.
            If LPM = LabelPrintingMode.ShippingLabel_PONumberPerCustomer Then

                If Not row.Item("Customer") Is DBNull.Value Then
                    companyNameShip = CStr(row.Item("Customer")).Trim.ToUpper
                Else
                    companyNameShip = ""
                End If

                If Not row.Item("Phone") Is DBNull.Value Then
                    phoneNumberShip = CStr(row.Item("Phone")).Trim
                Else
                    phoneNumberShip = ""
                End If
                If Not row.Item("Address") Is DBNull.Value Then
                    streetShip = CStr(row.Item("Address")).Trim
                Else
                    streetShip = ""
                End If
                If Not row.Item("City") Is DBNull.Value Then
                    cityShip = CStr(row.Item("City")).Trim
                Else
                    cityShip = ""
                End If
                If Not row.Item("State") Is DBNull.Value Then
                    stateShip = CStr(row.Item("State")).Trim
                Else
                    stateShip = ""
                End If
                If Not row.Item("ZipCode") Is DBNull.Value Then
                    zipcodeShip = CStr(row.Item("ZipCode")).Trim
                Else
                    zipcodeShip = ""
                End If

                Dim dr = DataMgrSales.GetStoreOrderHeader(drWorkOrder.Item("OrderId"), row.Item("CustomerId"))

                rePONumber = dr("PONumber").ToString.Trim
            Else
                rePONumber = CStr(drWorkOrder.Item("PONumber")).Trim
            End If

            ' Each label is one command block: two lines opened by STX (Chr(2)), then fixed
            ' command fields, each followed by data and ended with vbCr, and finally the 'E' line
            ' below.
            Text1 = Chr(2) & "Kf0040"
            Text1 = Text1 & Chr(2) & "L"
            Text1 = Text1 & "D11" & vbCr
            ' Format with "#0000" pads to at least four digits, so line boxes 7 of an order total
            ' of 120 prints as 0007/0120.
            Text1 = Text1 & "1911S000" & "1200" & "2580" & "0045" & "0045" & Format(drWorkOrder.Item("LineBoxes"), "#0000") & "/" & Format(orderBoxes, "#0000") + vbCr
            ' BoxId is padded to ten digits for the bar-code lines, so 12345 prints as 0000012345.
            Text1 = Text1 & "1D63" & "030" & "0" & "1380" & "245" & Format(BoxId, "#0000000000") & vbCr
            ' Label type 8 replaces the employee and invoice lines with an employee name cut to 16
            ' characters and a product name cut to 14 with the box code in brackets. It also adds
            ' the slot, cut to 5 characters.
            If Not shippingLabelId = 8 Then
                Text1 = Text1 & "1D63" & "023" & "00" & "0000" & "230" & Format(BoxId, "#0000000000") & vbCr
                Text1 = Text1 & "1D63" & "023" & "00" & "0000" & "030" & Format(BoxId, "#0000000000") & vbCr
                Text1 = Text1 & "1911S000" & "0310" & "2300" & "0270" & "0025" & CStr(drWorkOrder.Item("Employee")).Trim & " - " & Format(drWorkOrder.Item("InvoiceId"), "#000000") & vbCr
                Text1 = Text1 & "1911S000" & "0310" & "0300" & "0270" & "0025" & CStr(drWorkOrder.Item("Employee")).Trim & " - " & Format(drWorkOrder.Item("InvoiceId"), "#000000") & vbCr
            Else
                Text1 = Text1 & "1911S000" & "0350" & "3200" & "0240" & "0200" & Left(CStr(drWorkOrder.Item("Employee")).Trim, 16) & vbCr
                Text1 = Text1 & "1911S000" & "0350" & "1200" & "0240" & "0200" & Left(CStr(drWorkOrder.Item("Employee")).Trim, 16) & vbCr
                Text1 = Text1 & "1D63" & "023" & "00" & "0000" & "205" & Format(BoxId, "#0000000000") & vbCr
                Text1 = Text1 & "1D63" & "023" & "00" & "0000" & "005" & Format(BoxId, "#0000000000") & vbCr
                Text1 = Text1 & "1911S000" & "0310" & "2050" & "0320" & "0025" & Left(CStr(drWorkOrder.Item("Name")).Trim, 14) & " [" & CStr(drWorkOrder.Item("BoxCode")).Trim & "]" & vbCr
                Text1 = Text1 & "1911S000" & "0310" & "0050" & "0320" & "0025" & Left(CStr(drWorkOrder.Item("Name")).Trim, 14) & " [" & CStr(drWorkOrder.Item("BoxCode")).Trim & "]" & vbCr
                ' If Slot is NULL, CStr throws on the first slot line, and the empty Catch skips
                ' both slot lines while the rest of the label is kept.
                Try
                    Text1 = Text1 & "1911S000" & "0050" & "1300" & "0500" & "0040" & Left(CStr(drWorkOrder.Item("Slot")).Trim, 5) & vbCr
                    Text1 = Text1 & "1911S000" & "0050" & "3300" & "0500" & "0040" & Left(CStr(drWorkOrder.Item("Slot")).Trim, 5) & vbCr
                Catch ex As Exception
                End Try
            End If

            If (CStr(drWorkOrder.Item("Carrier")).Trim = "ARMELLINI") Then


                ' The carrier code comes from an application setting. A missing key gives Nothing,
                ' and that case, like an exception while reading settings, falls back to the
                ' built-in default code.
                ArmelliniCode = "BBQCO"
                Try
                    ArmelliniCode = System.Configuration.ConfigurationManager.AppSettings("ArmelliniCode")
                Catch exConfig As Exception
                    ArmelliniCode = "BBQCO"
                End Try

                If (ArmelliniCode Is Nothing) Then
                    ArmelliniCode = "BBQCO"
                End If

                ' The account is padded with spaces to 7 characters and the box code to 3, so
                ' 'AB12' becomes 'AB12' followed by three spaces. A longer value gives Space a
                ' negative count, which throws ArgumentException. The box-id placeholder is left
                ' in the string and replaced for each box.
                ArmelliniBarCode = ArmelliniCode & CustomerAccount & Space(7 - CustomerAccount.Length) & "<ArmelliniBoxId>" & BoxCodeArmellini & Space(3 - BoxCodeArmellini.Length) & "FLOWE" & vbCr
            End If

            ' The extra bar-code string stays Nothing for every other carrier, and VB compares
            ' Nothing as equal to "", so this block runs only for the matched carrier.
            If CStr(ArmelliniBarCode) <> "" Then
                ' The box id is padded to six digits and only the last six are kept, so 1234567
                ' becomes 234567 and 42 becomes 000042.
                Dim ShortBoxId As String = BoxId.ToString("#000000")
                ShortBoxId = Microsoft.VisualBasic.Right(ShortBoxId, 6)

                Text1 = Text1 & "1E2205000580055" & ArmelliniBarCode.Replace("<ArmelliniBoxId>", ShortBoxId)
            End If

            Text1 = Text1 & "1X1100001160005l03930002" & vbCr 'ES VERTICAL EN LA ETIQUETA: zona 1
            Text1 = Text1 & "1X1100003190268l00020015" & vbCr 'ES HORIZONTAL EN LA ETIQUETA: zona 3 - SUPERIOR
            Text1 = Text1 & "1X1100001180208l00020066" & vbCr 'ES VERTICAL EN LA ETIQUETA: Zona 2


            Text1 = Text1 & "1X1100003170005l03930002" & vbCr 'ES VERTICAL EN LA ETIQUETA: zona de pull date
            Text1 = Text1 & "1X1100002780208l01900002" & vbCr 'ES HORIZONTAL EN LA ETIQUETA: zona del botton
            Text1 = Text1 & "1X1100002550208l00020024" & vbCr 'ES HORIZONTAL EN LA ETIQUETA: rectangulo
            Text1 = Text1 & "1X1100001830005l03930072" & vbCr 'ES VERTICAL EN LA ETIQUETA: Zona Inferior - DiINFERIOR


            ' A UPC of '-' or empty skips both the bar code and the product name line. Otherwise
            ' the first 11 characters of the UPC go into the bar code and the first 28 characters
            ' of the name into the text line.
            If Not (UPC = "-" Or UPC = "") Then
                Text1 = Text1 & "1B2203501200019" & Left(UPC, 11) & vbCr
                Text1 = Text1 & "1911S000" & "1670" & "0050" & "0370" & "0020" & Left(CStr(drWorkOrder.Item("Name")), 28) & vbCr
            End If

            ' The slot is cut to 11 characters and padded with spaces back to 11, so 'A12' prints
            ' as A12 followed by eight spaces. With a NULL slot, the first 15 characters of the
            ' product name plus 11 spaces take its place in a different field.
            If Not drWorkOrder.Item("Slot") Is DBNull.Value Then
                If CStr(drWorkOrder.Item("Slot")).Trim.Length > 11 Then
                    strText = Left(CStr(drWorkOrder.Item("Slot")).Trim, 11)
                Else
                    strText = CStr(drWorkOrder.Item("Slot")).Trim
                End If



                Text1 = Text1 & "1911S000" & "1900" & "0100" & "0160" & "0146" & strText & Space(11 - strText.Length) & vbCr
            Else
                Text1 = Text1 & "1911S000" & "2000" & "0100" & "0110" & "0090" & Left(CStr(drWorkOrder.Item("Name")), 15) & Space(11) & vbCr
            End If

            ' The pull-date pair prints only when a pull date exists. Label type 6 changes the
            ' caption and strips the words 'Display Until' from the value, so 'Display Until X'
            ' prints as ' X'.
            If (Not PullDate = "-" And Not PullDate = "") Then

                If shippingLabelId = 6 Then
                    Text1 = Text1 & "1911S000" & "1700" & "1500" & "0260" & "0027" & "DISP UNTIL" & vbCr
                    Text1 = Text1 & "1911S000" & "1590" & "1500" & "0270" & "0027" & PullDate.Replace("Display Until", "") & vbCr
                Else
                    Text1 = Text1 & "1911S000" & "1700" & "1500" & "0260" & "0027" & "PULL DATE" & vbCr
                    Text1 = Text1 & "1911S000" & "1590" & "1500" & "0270" & "0027" & PullDate & vbCr
                End If

            End If

            If Not (RetailPrice = "-" Or RetailPrice = "") Then
                Text1 = Text1 & "1911S000" & "1470" & "1500" & "0270" & "0030" & "S.R.P." & vbCr
                Text1 = Text1 & "1911S000" & "1360" & "1500" & "0270" & "0030" & RetailPrice & vbCr
            End If

            Text1 = Text1 & "1911S000" & "1200" & "1500" & "0380" & "0035" & CStr(drWorkOrder.Item("BoxCode")).Trim & " " & CStr(drWorkOrder.Item("Pack")) & vbCr
            Text1 = Text1 & "1911S000" & "0450" & "0050" & "0270" & "0025" & CStr(drWorkOrder.Item("Carrier")).Trim & vbCr
            ' Each label type adds at most one date line based on DueDate. Type 1 adds 9 days and
            ' type 3 adds 2 days, both printed as MM/dd/yy. Type 2 adds 5 days for products 1 and
            ' 2 and 7 days otherwise, printed as ddMM. Types 4 and 5 print the pull date, type 0
            ' prints only the day of the month, and any other type adds nothing here.
            If shippingLabelId = 1 Then 'Display until
                Text1 = Text1 & "1911S000" & "0450" & "0450" & "0450" & "0040" & "DISPLAY UNTIL DATE - " & Format(CDate(drWorkOrder.Item("DueDate")).AddDays(9), "MM/dd/yy") + vbCr
            ElseIf shippingLabelId = 3 Then 'WAREHOUSE ARRIVAL
                Text1 = Text1 & "1911S000" & "0450" & "2200" & "0260" & "0027" & "WAREHOUSE ARRIVAL - " & Format(CDate(drWorkOrder.Item("DueDate")).AddDays(2), "MM/dd/yy") + vbCr
            ElseIf shippingLabelId = 2 Then  'Fecha que muestra la etiqueta
                If drWorkOrder.Item("ProductId") = 1 Or drWorkOrder.Item("ProductId") = 2 Then 'Langui o Wildflower
                    Text1 = Text1 & "1911S000" & "0430" & "3500" & "0450" & "0040" & Format(CDate(drWorkOrder.Item("DueDate")).AddDays(5), "ddMM") & vbCr
                Else
                    Text1 = Text1 & "1911S000" & "0430" & "3500" & "0450" & "0040" & Format(CDate(drWorkOrder.Item("DueDate")).AddDays(7), "ddMM") & vbCr
                End If
            ElseIf shippingLabelId = 4 Or shippingLabelId = 5 Then   'Fecha que muestra la etiqueta
                Text1 = Text1 & "1911S000" & "0430" & "1500" & "0450" & "0040" & PullDate & vbCr
            ElseIf shippingLabelId = 0 Then 'Que es esta fecha
                Text1 = Text1 & "1911S000" & "0450" & "1950" & "0270" & "0025" & Day(CDate(drWorkOrder.Item("DueDate"))).ToString & vbCr
            End If

            ' rePONumber is the per-box PO in per-customer mode and the work order's PO in every
            ' other mode.
            Text1 = Text1 & "1911S000" & "2580" & "2600" & "0450" & "0048" & rePONumber & vbCr
            Text1 = Text1 & "1911S000" & "2580" & "2150" & "0450" & "0040" & "PO#" & vbCr

            Text1 = Text1 & "1911S000" & "3200" & "2750" & "0300" & "0030" & Format(drWorkOrder.Item("InvoiceId"), "#000000") & vbCr


            ' The sender line joins the upper-cased company name, two spaces and the toll-free
            ' number, which is empty when NULL.
            Text1 = Text1 & "1911S000" & "3200" & "0050" & "0300" & "0030" & companyName & "  " & phoneNumber & vbCr

            Text1 = Text1 & "1911S000" & "2900" & "0050" & "0700" & "0058" & companyNameShip.Trim & vbCr
            Text1 = Text1 & "1911S000" & "2730" & "0050" & "0370" & "0028" & streetShip.Trim & vbCr
            Text1 = Text1 & "1911S000" & "2570" & "0050" & "0370" & "0028" & cityShip.Trim & ", " & stateShip.Trim & " " & zipcodeShip.Trim & vbCr
            ' 'E' closes this label's command block; anything appended after it starts a new
            ' block.
            Text1 = Text1 & "E" + vbCr


            'LABEL OF TIME BB3 xxxxxxxxxx

            If shippingLabelId = 5 Then
                ' Label type 5 appends a second, short price label for each box. The test is only
                ' against an empty string, so a price of '-' still produces this label. Both
                ' labels are then copied together NumberOfLabels times.
                If Not (RetailPrice = "") Then
                    Text1 = Text1 + Chr(2) & "Kf0040"
                    Text1 = Text1 + Chr(2) & "L"
                    Text1 = Text1 + "D11" & vbCr
                    Text1 = Text1 & "1911S000" & "1900" & "0800" & "0200" & "0200" & RetailPrice & vbCr
                    Text1 = Text1 & "1D63" & "010" & "00" & "0500" & "030" & Format(BoxId, "#0000000000") & vbCr
                    Text1 = Text1 & "E" + vbCr
                End If
            End If
            '------------------------------------



            If NumberOfLabels > 1 Then
                ' Copies the finished text for this box, so with NumberOfLabels 3, Text1 becomes
                ' three back-to-back copies.
                Dim SingleLabel As String = Text1
                For i = 2 To NumberOfLabels
                    Text1 = Text1 + SingleLabel
                Next
            End If

            ' Text2 collects all boxes in table order. This is the text that gets printed unless
            ' the template path or the type 7 or 9 path below replaces it.
            Text2 = Text2 + Text1
        Next
        '===============================


        strText = DataMgrPrinting.GetShippingLabelTemplate(intPinterModelId, shippingLabelId)


        'Armar la estructura de la etiqueta
        ' Se trajo la etiqueta desde un aspx que se puede configurar
        Dim LabelInfo As New DataManagerProduction.BoxLabeInfo

        ' strText now holds the template fetched for intPinterModelId and shippingLabelId.
        ' LabelInfo gathers the values used both by the template replacements and by
        ' GetShippingLabelPrinterScript, starting with the sender's address.
        LabelInfo.CompanyAddress.Name = companyName
        LabelInfo.CompanyAddress.Street = street
        LabelInfo.CompanyAddress.City = city
        LabelInfo.CompanyAddress.State = state
        LabelInfo.CompanyAddress.ZipCode = zipcode
        LabelInfo.CompanyAddress.TollFree = phoneNumber

        ' These ship-to values belong to the work order's customer. In per-customer mode the
        ' template loop overwrites them for each box.
        LabelInfo.ShippingAddress.Name = companyNameShip
        LabelInfo.ShippingAddress.Street = streetShip
        LabelInfo.ShippingAddress.City = cityShip
        LabelInfo.ShippingAddress.State = stateShip
        LabelInfo.ShippingAddress.ZipCode = zipcodeShip
        LabelInfo.ShippingAddress.Phone = phoneNumberShip

        LabelInfo.UPC.ProductName = CStr(drWorkOrder.Item("Name")).Trim
        LabelInfo.UPC.UPCNumber = UPC.Trim
        LabelInfo.UPC.PullDate = PullDate.Trim
        LabelInfo.UPC.RetailPrice = RetailPrice.Trim
        ' GetUPCComments reads the order line's comments through a stored procedure. When those
        ' comments are empty, the UpcProductSourceText setting takes their place, and that setting
        ' is itself Nothing when the key is absent.
        LabelInfo.UPC.UPCComments = GetUPCComments(drWorkOrder.Item("LineId"))

        Dim UpcProductSourceText As String

        Try
            ' ConfigurationSettings.AppSettings returns Nothing for a key that is not present, and
            ' the Catch maps any exception here to an empty string.
            UpcProductSourceText = System.Configuration.ConfigurationSettings.AppSettings("UpcProductSourceText")
        Catch ex As Exception
            UpcProductSourceText = ""
        End Try

        If String.IsNullOrEmpty(LabelInfo.UPC.UPCComments) Then
            LabelInfo.UPC.UPCComments = UpcProductSourceText
        End If

        LabelInfo.Carrier.Name = CStr(drWorkOrder.Item("Carrier")).Trim
        LabelInfo.Carrier.Id = drWorkOrder.Item("CarrierId")
        LabelInfo.Customer.Name = companyNameShip.Trim
        LabelInfo.Customer.Id = drWorkOrder.Item("CustomerId")
        ' A NULL Slot makes CStr throw, and the empty Catch leaves SlotNumber as it was before
        ' this line.
        Try
            LabelInfo.SlotNumber = CStr(drWorkOrder.Item("Slot")).Trim
        Catch ex2 As Exception
        End Try

        LabelInfo.ProductName = CStr(drWorkOrder.Item("Name")).Trim
        ' The template's <PONumber> uses this work-order value, except in per-customer mode, where
        ' each box gets its own PO number below.
        LabelInfo.PONumber = CStr(drWorkOrder.Item("PONumber")).Trim
        LabelInfo.OrderId = drWorkOrder.Item("InvoiceId")
        LabelInfo.DueDate = drWorkOrder.Item("DueDate")
        LabelInfo.Pack = drWorkOrder.Item("Pack")
        LabelInfo.BoxCode = CStr(drWorkOrder.Item("BoxCode")).Trim
        LabelInfo.Employee = CStr(drWorkOrder.Item("Employee")).Trim
        LabelInfo.OrderBoxes = orderBoxes
        LabelInfo.LineBoxes = drWorkOrder.Item("LineBoxes")

        If Not drWorkOrder.Item("VendorCode") Is DBNull.Value Then
            LabelInfo.VendorCode = drWorkOrder.Item("VendorCode").ToString.Trim
        Else
            LabelInfo.VendorCode = ""
        End If
        If Not drWorkOrder.Item("ExternalSequenceNumber") Is DBNull.Value Then
            ' ExternalSequenceNumber is parsed from its text form, so a non-numeric value throws
            ' FormatException out of the method. A NULL value gives 0, which prints as 00.
            LabelInfo.ExternalSequenceNumber = Integer.Parse(CStr(drWorkOrder.Item("ExternalSequenceNumber")))
        Else
            LabelInfo.ExternalSequenceNumber = 0
        End If
        If Not drWorkOrder.Item("OrderLineComments") Is DBNull.Value Then
            LabelInfo.OrderLineComments = drWorkOrder.Item("OrderLineComments").ToString.Trim
        Else
            LabelInfo.OrderLineComments = ""
        End If

        ' SI EXISTE UN FORMATO DE ETIQUETA DEFINIDO CON SUS COMANDOS
        ' SE HARA UN ENVIO ESPECIAL
        If strText <> "" Then

            ' Template path, taken when the fetched template is neither empty nor Nothing. The
            ' template is filled once with the values shared by all boxes, then copied for each
            ' box to fill the box-specific placeholders. The built-in text composed above is
            ' discarded.
            Dim success As Boolean = False

            ' In Generic_TextFormatPOInBox mode the ship-to and PO placeholders are filled once
            ' from the work order's customer. In per-customer mode they are filled per box below,
            ' and in any other mode they remain in the text as written.
            If LPM = LabelPrintingMode.Generic_TextFormatPOInBox Then
                'Reemplazos comun
                strText = strText.Replace("<Customer>", LabelInfo.Customer.Name)
                strText = strText.Replace("<ShippingStreet>", LabelInfo.ShippingAddress.Street)
                strText = strText.Replace("<ShippingCity>", LabelInfo.ShippingAddress.City)
                strText = strText.Replace("<ShippingState>", LabelInfo.ShippingAddress.State)
                strText = strText.Replace("<ShippingZipCode>", LabelInfo.ShippingAddress.ZipCode)
                strText = strText.Replace("<PONumber>", LabelInfo.PONumber)
            End If

            'Reemplazos comun
            strText = strText.Replace("<Company>", LabelInfo.CompanyAddress.Name)
            strText = strText.Replace("<CompanyTollFree>", LabelInfo.CompanyAddress.TollFree)
            strText = strText.Replace("<CompanyStreet>", LabelInfo.CompanyAddress.Street)
            strText = strText.Replace("<CompanyCity>", LabelInfo.CompanyAddress.City)
            strText = strText.Replace("<CompanyState>", LabelInfo.CompanyAddress.State)
            strText = strText.Replace("<CompanyZipCode>", LabelInfo.CompanyAddress.ZipCode)
            ' Numbers are zero-padded as on the built-in label: order 4521 becomes 004521, and
            ' LineBoxes and OrderBoxes get four digits.
            strText = strText.Replace("<Order>", Format(LabelInfo.OrderId, "#000000"))
            strText = strText.Replace("<Slot>", LabelInfo.SlotNumber)
            strText = strText.Replace("<Product>", LabelInfo.ProductName)
            strText = strText.Replace("<LineBoxes>", Format(LabelInfo.LineBoxes, "#0000"))
            strText = strText.Replace("<OrderBoxes>", Format(LabelInfo.OrderBoxes, "#0000"))
            strText = strText.Replace("<BoxCode>", LabelInfo.BoxCode)
            strText = strText.Replace("<Pack>", LabelInfo.Pack.ToString)
            strText = strText.Replace("<Employee>", LabelInfo.Employee)
            strText = strText.Replace("<Carrier>", LabelInfo.Carrier.Name)
            ' <DueDay> is the day of the month without padding, while <DueDate> uses MM/dd/yyyy.
            ' The replacements run in sequence, so a value that contains a later placeholder's
            ' text is itself replaced by that later line.
            strText = strText.Replace("<DueDay>", LabelInfo.DueDate.Day.ToString)
            strText = strText.Replace("<PullDate>", LabelInfo.UPC.PullDate)
            strText = strText.Replace("<UPC>", LabelInfo.UPC.UPCNumber)
            strText = strText.Replace("<RetailPrice>", LabelInfo.UPC.RetailPrice)
            strText = strText.Replace("<DueDate>", LabelInfo.DueDate.ToString("MM/dd/yyyy"))
            strText = strText.Replace("<VendorCode>", LabelInfo.VendorCode.Trim)
            ' With the "#00" format a sequence number of 3 prints as 03, and 123 prints in full.
            strText = strText.Replace("<ExternalSequenceNumber>", LabelInfo.ExternalSequenceNumber.ToString("#00"))
            strText = strText.Replace("<OrderLineComments>", LabelInfo.OrderLineComments.Trim)
            strText = strText.Replace("<UPCComments>", LabelInfo.UPC.UPCComments)

            Text1 = ""
            Text2 = ""

            For Each row In dtBoxes.Rows
                BoxId = row.Item("BoxId")

                ' Each box starts again from the shared filled template, so values set for one box
                ' never carry into the next. The BoxId is padded to ten digits, as on the built-in
                ' label.
                Text1 = strText.Replace("<BoxId>", Format(BoxId, "#0000000000"))

                    ' NUEVO CAMBIO PARA QUE SI FUNCIONE
                    If LPM = LabelPrintingMode.ShippingLabel_PONumberPerCustomer Then
                        ' The box's customer fields overwrite LabelInfo, so after the loop
                        ' LabelInfo holds the last box's ship-to values.
                        If Not row.Item("Customer") Is DBNull.Value Then
                        LabelInfo.Customer.Name = CStr(row.Item("Customer")).Trim.ToUpper
                    Else
                        LabelInfo.Customer.Name = ""
                    End If
                    If Not row.Item("Phone") Is DBNull.Value Then
                        LabelInfo.ShippingAddress.Phone = CStr(row.Item("Phone")).Trim
                    Else
                        LabelInfo.ShippingAddress.Phone = ""
                    End If
                    If Not row.Item("Address") Is DBNull.Value Then
                        LabelInfo.ShippingAddress.Street = CStr(row.Item("Address")).Trim
                    Else
                        LabelInfo.ShippingAddress.Street = ""
                    End If
                    If Not row.Item("City") Is DBNull.Value Then
                        LabelInfo.ShippingAddress.City = CStr(row.Item("City")).Trim
                    Else
                        LabelInfo.ShippingAddress.City = ""
                    End If
                    If Not row.Item("State") Is DBNull.Value Then
                        LabelInfo.ShippingAddress.State = CStr(row.Item("State")).Trim
                    Else
                        LabelInfo.ShippingAddress.State = ""
                    End If
                    If Not row.Item("ZipCode") Is DBNull.Value Then
                        LabelInfo.ShippingAddress.ZipCode = CStr(row.Item("ZipCode")).Trim
                    Else
                        LabelInfo.ShippingAddress.ZipCode = ""
                    End If

                    Text1 = Text1.Replace("<Customer>", LabelInfo.Customer.Name)
                    Text1 = Text1.Replace("<ShippingStreet>", LabelInfo.ShippingAddress.Street)
                    Text1 = Text1.Replace("<ShippingCity>", LabelInfo.ShippingAddress.City)
                    Text1 = Text1.Replace("<ShippingState>", LabelInfo.ShippingAddress.State)
                    Text1 = Text1.Replace("<ShippingZipCode>", LabelInfo.ShippingAddress.ZipCode)
                    ' The PO number is looked up through GetStoreOrderHeader once for every box,
                    ' using the order and that box's customer.
                    Text1 = Text1.Replace("<PONumber>", DataMgrSales.GetStoreOrderHeader(drWorkOrder.Item("OrderId"), row.Item("CustomerId"))("PONumber").ToString.Trim)

                End If

                ' The carrier bar-code placeholder is replaced only for the matched carrier, with
                ' the box id cut to its last six digits as on the built-in label.
                If CStr(ArmelliniBarCode) <> "" Then


                    Dim ShortBoxId As String = BoxId.ToString("#000000")
                    ShortBoxId = Microsoft.VisualBasic.Right(ShortBoxId, 6)

                    Text1 = Text1.Replace("<ArmelliniBarCode>", ArmelliniBarCode.Replace("<ArmelliniBoxId>", ShortBoxId))

                End If

            ' Copies per box work as on the built-in path, so NumberOfLabels 2 doubles each box's
            ' text.
            If NumberOfLabels > 1 Then
                Dim SingleLabel As String = Text1
                For i = 2 To NumberOfLabels
                    Text1 = Text1 + SingleLabel
                Next
            End If

                Text2 = Text2 + Text1
            Next

        Else
            'NO ESTA PARAMETRIZADA LA ETIQUETA 
            'SE LE ENVIARA LA DE FORMA PREDEFINIDA EN EL PROGRAMA
            If shippingLabelId = 7 Or shippingLabelId = 9 Then
                ' Without a template, label types 7 and 9 take their layouts from
                ' GetShippingLabelPrinterScript, which replaces the text composed in the first
                ' loop. Every other type prints that first-loop text.
                Text2 = GetShippingLabelPrinterScript(shippingLabelId, LabelInfo, lines, vbCr, NumberOfLabels)
            End If
        End If

        Dim Printed As Boolean = False

        ' Text2 is empty when, for example, the work order has no boxes. In that case nothing is
        ' sent and the method returns False.
        If Text2 <> "" Then
            Printed = PrintLabels(PrinterName, Text2)
        End If

        Return (Printed)

    End Function
    ''' <summary>
    ''' Runs the GetUPCComments stored procedure for one order line and returns UPCComments from the
    ''' first row. A DBNull value becomes an empty string through ToString, and a result with no
    ''' rows throws IndexOutOfRangeException.
    ''' </summary>
    Public Function GetUPCComments(OrderLineId As Integer) As String

        Dim params As New List(Of SqlClient.SqlParameter)

        params.Add(New SqlClient.SqlParameter("@LineId", OrderLineId))

        Dim ds As DataSet = ExecuteProcedureDataSet("GetUPCComments", params)
        Return ds.Tables(0).Rows(0).Item("UPCComments").ToString()
    End Function
    ''' <summary>
    ''' Returns every box recorded for a work order, with its customer's address columns. The LEFT
    ''' OUTER JOIN keeps boxes whose customer has no qryCustomers row; their customer columns come
    ''' back NULL, and PrintShippingLabels turns those into empty text.
    ''' </summary>
    Public Function GetBoxesInWorkOrder(WorkOrderId As Integer) As DataTable

        Dim strSQL As String

        strSQL = "  SELECT tblFinalProductInventory.BoxId, qryCustomers.Name AS Customer, qryCustomers.Address, qryCustomers.City, "
        strSQL &= "   qryCustomers.ZipCode, qryCustomers.Phone, qryCustomers.Fax, qryCustomers.Country, qryCustomers.CountryCode, "
        strSQL &= "   qryCustomers.StateCode, qryCustomers.State, qryCustomers.CustomerGroup, tblFinalProductInventory.WorkOrderId, "
        strSQL &= "   tblFinalProductInventory.LineId, tblFinalProductInventory.CustomerId "
        strSQL &= " FROM tblFinalProductInventory LEFT OUTER JOIN "
        strSQL &= "   qryCustomers ON tblFinalProductInventory.CustomerId = qryCustomers.CustomerId "
        strSQL &= " WHERE tblFinalProductInventory.WorkOrderId = " & WorkOrderId.ToString

        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Builds the built-in shipping labels for label types 7 and 9: one block per id in BoxIds,
    ''' each repeated LabelsQuantity times. Any other type returns an empty string. chrEndLine ends
    ''' most lines, while the box count line always ends with vbCr.
    ''' </summary>
    Public Function GetShippingLabelPrinterScript(ByVal LabelTypeId As Integer, ByVal LabelInfo As DataManagerProduction.BoxLabeInfo, ByVal BoxIds() As Integer, ByVal chrEndLine As String, ByVal LabelsQuantity As Integer) As String

        Dim Text As String = ""
        Dim Text2 As String = ""
        Dim BoxId As Integer
        Dim ll As Integer
        Dim SlotNumber As String

        ' VB compares a Nothing string as equal to "", so both give an empty slot. A longer slot
        ' is cut to 11 characters after trimming.
        If LabelInfo.SlotNumber <> Nothing Then
            If LabelInfo.SlotNumber.Trim.Length > 11 Then
                SlotNumber = Left(LabelInfo.SlotNumber.Trim, 11)
            Else
                SlotNumber = LabelInfo.SlotNumber.Trim
            End If
        Else
            SlotNumber = ""
        End If
        ' LabelInfo.SlotNumber is replaced with the trimmed, cut value before the layouts read it.
        LabelInfo.SlotNumber = SlotNumber


        Select Case LabelTypeId

            Case 7

                For Each BoxId In BoxIds
                    Text = Chr(2) & "Kf0040"
                    Text = Text & Chr(2) & "L"
                    Text = Text & "D11" & chrEndLine
                    ' The ¦ characters only split the fixed fields for readability and are removed
                    ' at the end of the block, so '1911S00¦0270¦0010' is sent as 1911S0002700010.
                    ' The slot is padded with spaces to 11 characters.
                    Text = Text & "1911S00¦0270¦0010¦0150¦0120" & LabelInfo.SlotNumber & Space(11 - LabelInfo.SlotNumber.Length) & chrEndLine
                    Text = Text & "1911S00¦0290¦0230¦0060¦0050¦PO#  " & LabelInfo.PONumber & chrEndLine
                    Text = Text & "1911S00¦0245¦0010¦0050¦0040" & LabelInfo.Pack.ToString & " PACK, " & LabelInfo.ProductName & chrEndLine
                    Text = Text & "1911S00¦0225¦0010¦0026¦0024¦Consumer UPC: " & LabelInfo.UPC.UPCNumber & chrEndLine
                    Text = Text & "1911S00¦0203¦0010¦0032¦0028¦Sell By: " & LabelInfo.UPC.PullDate & chrEndLine
                    Text = Text & "1911S00¦0172¦0210¦0028¦0028¦Ship To:" & chrEndLine
                    Text = Text & "1911S00¦0155¦0210¦0030¦0030" & LabelInfo.ShippingAddress.Name.ToUpper & chrEndLine
                    Text = Text & "1911S00¦0140¦0210¦0027¦0027" & LabelInfo.ShippingAddress.Street & chrEndLine
                    Text = Text & "1911S00¦0125¦0210¦0027¦0027" & LabelInfo.ShippingAddress.City & ", " & LabelInfo.ShippingAddress.State & " " & LabelInfo.ShippingAddress.ZipCode & chrEndLine
                    Text = Text & "1911S00¦0110¦0210¦0027¦0027" & LabelInfo.ShippingAddress.Phone & chrEndLine
                    Text = Text & "1911S00¦0172¦0010¦0028¦0028¦From:" & chrEndLine
                    Text = Text & "1911S00¦0155¦0010¦0030¦0030" & LabelInfo.CompanyAddress.Name.ToUpper & chrEndLine
                    Text = Text & "1911S00¦0140¦0010¦0027¦0027" & LabelInfo.CompanyAddress.Street & chrEndLine
                    Text = Text & "1911S00¦0125¦0010¦0027¦0027" & LabelInfo.CompanyAddress.City & ", " & LabelInfo.CompanyAddress.State & " " & LabelInfo.CompanyAddress.ZipCode & chrEndLine
                    Text = Text & "1911S00¦0110¦0010¦0027¦0027" & LabelInfo.CompanyAddress.TollFree & chrEndLine
                    Text = Text & "1X11000¦0090¦0005¦l¦0393¦0002" & chrEndLine
                    Text = Text & "1X11000¦0050¦0180¦l¦0002¦0038" & chrEndLine 'Dieciocho linea para partir la pagina1
                    Text = Text & "1X11000¦0050¦0320¦l¦0002¦0038" & chrEndLine 'Dieciocho linea para partir la pagina
                    Text = Text & "1D63023¦0050¦0030" & Format(BoxId, "#0000000000") & chrEndLine
                    Text = Text & "1911S00¦0055¦0200¦0030¦0025¦Order# " & Format(LabelInfo.OrderId, "#00000") & chrEndLine
                    Text = Text & "1911S00¦0055¦0340¦0052¦0035" & LabelInfo.BoxCode & " " & LabelInfo.Pack.ToString & chrEndLine
                    Text = Text & "1911S00¦0070¦0200¦0040¦0040" & Format(LabelInfo.LineBoxes, "#0000") & "/" & Format(LabelInfo.OrderBoxes, "#0000") + vbCr
                    Text = Text & "1911S00¦0032¦0050¦0022¦0022" & LabelInfo.Employee.Trim & "  Order# " & Format(LabelInfo.OrderId, "#00000") & chrEndLine
                    Text = Text & "1911S00¦0032¦0270¦0022¦0022" & LabelInfo.Employee.Trim & "  Order# " & Format(LabelInfo.OrderId, "#00000") & chrEndLine
                    Text = Text & "1D63023¦0000¦0030" & Format(BoxId, "#0000000000") & chrEndLine
                    Text = Text & "1D63023¦0000¦0250" & Format(BoxId, "#0000000000") & chrEndLine
                    Text = Text & "E" + chrEndLine
                    ' This Replace runs over the data too, so a ¦ inside a name, address or PO
                    ' number is removed along with the separators.
                    Text = Text.Replace("¦", "")


                    ' LabelsQuantity 3 sends three copies of each box's block, and a value of 1 or
                    ' less sends one.
                    If LabelsQuantity > 1 Then
                        Dim SingleLabel As String = Text
                        For ll = 2 To LabelsQuantity
                            Text = Text + SingleLabel
                        Next
                    End If

                    Text2 = Text2 + Text
                Next

            Case 9

                For Each BoxId In BoxIds
                    Text = Chr(2) & "Kf0040"
                    Text = Text & Chr(2) & "L"
                    Text = Text & "D11" & chrEndLine
                    Text = Text & "1911S00¦0300¦0010¦0100¦0070¦PO# " & LabelInfo.PONumber & chrEndLine
                    ' Type 9 cuts the product name to 16 characters and joins it to the pack size,
                    ' for example 'Spring Mix/12 PK'.
                    Text = Text & "1911S00¦0260¦0010¦0100¦0065¦" & Left(LabelInfo.ProductName, 16) & "/" & LabelInfo.Pack.ToString & " PK" & chrEndLine
                    Text = Text & "1911S00¦0220¦0010¦0100¦0070¦BOX CODE: " & LabelInfo.BoxCode & chrEndLine
                    Text = Text & "1911S00¦0180¦0010¦0100¦0070¦GD: " & LabelInfo.UPC.PullDate & chrEndLine
                    Text = Text & "1911S00¦0140¦0010¦0100¦0065¦" & LabelInfo.Customer.Name & chrEndLine
                    ' The sender line holds the company name, city and state separated by
                    ' four-space gaps, followed by the toll-free number. Type 9 prints no ship-to
                    ' address, only the customer name above.
                    Text = Text & "1911S00¦0095¦0010¦0050¦0030¦" & LabelInfo.CompanyAddress.Name & Space(4) & LabelInfo.CompanyAddress.City & ", " & LabelInfo.CompanyAddress.State & Space(4) & "Toll Free: " & LabelInfo.CompanyAddress.TollFree & chrEndLine
                    Text = Text & "1X11000¦0090¦0005¦l¦0393¦0002" & chrEndLine
                    Text = Text & "1X11000¦0050¦0180¦l¦0002¦0038" & chrEndLine 'Dieciocho linea para partir la pagina1
                    Text = Text & "1X11000¦0050¦0320¦l¦0002¦0038" & chrEndLine 'Dieciocho linea para partir la pagina
                    Text = Text & "1D63023¦0050¦0030" & Format(BoxId, "#0000000000") & chrEndLine
                    Text = Text & "1911S00¦0055¦0200¦0030¦0025¦Order# " & Format(LabelInfo.OrderId, "#00000") & chrEndLine
                    Text = Text & "1911S00¦0055¦0340¦0052¦0035" & LabelInfo.BoxCode & " " & LabelInfo.Pack.ToString & chrEndLine
                    Text = Text & "1911S00¦0070¦0200¦0040¦0040" & Format(LabelInfo.LineBoxes, "#0000") & "/" & Format(LabelInfo.OrderBoxes, "#0000") + vbCr
                    Text = Text & "1911S00¦0032¦0050¦0022¦0022" & LabelInfo.Employee.Trim & "  Order# " & Format(LabelInfo.OrderId, "#00000") & chrEndLine
                    Text = Text & "1911S00¦0032¦0270¦0022¦0022" & LabelInfo.Employee.Trim & "  Order# " & Format(LabelInfo.OrderId, "#00000") & chrEndLine
                    Text = Text & "1D63023¦0000¦0030" & Format(BoxId, "#0000000000") & chrEndLine
                    Text = Text & "1D63023¦0000¦0250" & Format(BoxId, "#0000000000") & chrEndLine
                    Text = Text & "E" + chrEndLine
                    Text = Text.Replace("¦", "")

                    If LabelsQuantity > 1 Then
                        Dim SingleLabel As String = Text
                        For ll = 2 To LabelsQuantity
                            Text = Text + SingleLabel
                        Next
                    End If

                    Text2 = Text2 + Text
                Next
        End Select

        Return (Text2)
    End Function

    ''' <summary>
    ''' Returns the command text for a run of UPC labels for one printer model and UPC type. When
    ''' GetUPCLabelTemplate supplies a template, it is filled and wrapped with the model's start,
    ''' quantity and end symbols. Otherwise the text comes from the fixed layout for UPCTypeId, with
    ''' data hyphens and apostrophes shielded from the separator removals. An unknown UPCTypeId with
    ''' no template returns the empty or Nothing template value.
    ''' </summary>
    Public Function GetUPCText(ByVal PrinterModel As PrinterModel, ByVal UPCTypeId As Integer, ByVal Name As String, ByVal UPC As String, ByVal RetailPrice As String, ByVal PullDate As String, ByVal Slot As String, ByVal UPCComments As String, ByVal Quantity As Integer, ByVal PullDate2 As String) As String

        ' LA FUNCIÓN DONDE SE BUSCABA LA PLANTILLA DE QUERIES DB FUE MOVIDO A GetUPCLabelTemplate

        Dim si, UPCSourceText, strName, strName2 As String
        Dim arr() As String
        Dim i, vez As Integer

        Try
            ' Comments that the caller leaves empty fall back to the UpcProductSourceText setting,
            ' which is Nothing when the key is absent.
            UPCSourceText = System.Configuration.ConfigurationSettings.AppSettings("UpcProductSourceText")
        Catch ex As Exception
            UPCSourceText = ""
        End Try

        If String.IsNullOrEmpty(UPCComments) Then
            UPCComments = UPCSourceText
        End If

        ' GetUPCLabelTemplate returns Nothing for a missing row and "" for a NULL script. The <>
        ' "" test below is False for both, so either case goes to the built-in layouts.
        si = Me.GetUPCLabelTemplate(PrinterModel.Id, UPCTypeId)

        ' DIVIDIR NAME EN 2
        strName2 = ""

        ' A ';' splits Name into two lines, so 'Rose Bunch;Red' gives Name 'Rose Bunch' and a
        ' second line 'Red'. Parts after a second ';' are ignored, and an empty or Nothing Name
        ' becomes "".
        If Not String.IsNullOrEmpty(Name) Then
            If Name.IndexOf(";") <> -1 Then
                Dim shortNames() As String = Name.Split(";")
                Name = shortNames(0).Trim()
                strName2 = shortNames(1).Trim()
            End If
        Else
            Name = ""
            strName2 = ""
        End If


        ' Template path: after the placeholders are replaced, the symbols wrap the body around the
        ' full Quantity. StartSymbol 'S', QuantitySymbol 'Q', EndSymbol 'E' and Quantity 12 give
        ' 'S' + body + 'Q12E'. A NULL symbol adds nothing, and unlike most built-in layouts the
        ' quantity is not halved.
        If (si <> "") Then

            ' REEMPLAZOS
            si = si.Replace("<PullDate>", PullDate)
            si = si.Replace("<PullDate2>", PullDate2)
            si = si.Replace("<Product>", Name)
            si = si.Replace("<Product2>", strName2)
            si = si.Replace("<Slot>", Slot)
            si = si.Replace("<RetailPrice>", RetailPrice)
            si = si.Replace("<UpcComment>", UPCComments)
            si = si.Replace("<UPC>", UPC)

            ' CREAR BLOQUE DE CODIGO REPETIDO
            si = PrinterModel.StartSymbol & si & PrinterModel.QuantitySymbol & Quantity.ToString & PrinterModel.EndSymbol


        Else
            ' Hyphens in the data are held aside from the dash removal below and restored at the end.
            UPCComments = UPCComments?.Replace("-"c, ChrW(3))
            PullDate = PullDate?.Replace("-"c, ChrW(3))
            RetailPrice = RetailPrice?.Replace("-"c, ChrW(3))
            Name = Name?.Replace("-"c, ChrW(3))
            ' Type 0 writes its fields as plain concatenated literals with no hyphens to strip.
            ' Only the data substitution at the top and the restore at the end affect it.
            If UPCTypeId = 0 Then   'Deshoje
                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                si = si & "1B33" & "036" & "00" & "250" & "240" & Left(UPC, 11) & vbCr    'Barra
                si = si & "1B33" & "036" & "00" & "250" & "022" & Left(UPC, 11) & vbCr    'Barra
                si = si & "1911S000" & "0750" & "2350" & "0270" & "0024" & Name & vbCr    'Nombre
                si = si & "1911S000" & "0750" & "0200" & "0270" & "0024" & Name & vbCr    'Nombre
                si = si & "1911S000" & "0100" & "2990" & "0200" & "0025" & vbCr           'Here buy
                si = si & "1911S000" & "0100" & "0860" & "0200" & "0025" & vbCr           'Here buy
                si = si & "1911S000" & "0100" & "2350" & "0300" & "0035" & RetailPrice & vbCr     'Precio
                si = si & "1911S000" & "0100" & "0200" & "0300" & "0035" & RetailPrice & vbCr     'Precio
                si = si & "1911S000" & "0000" & "2640" & "0200" & "0020" & UPCComments & vbCr        'Treatment
                si = si & "1911S000" & "0000" & "0500" & "0200" & "0020" & UPCComments & vbCr        'Treatment
                si = si & "1911S000" & "0100" & "3550" & "0200" & "0020" & PullDate & vbCr    'Rot
                si = si & "1911S000" & "0100" & "1380" & "0200" & "0020" & PullDate & vbCr    'Rot
                ' The Q count is half of Quantity, rounded up. For 5, 5/2 = 2.5 is above Int(2.5)
                ' = 2, so 5 \ 2 + 1 = 3 is used; 4 gives exactly 2. Quantity / 2 is a Double
                ' division, which is what lets the comparison detect an odd count.
                If Quantity / 2 > Int(Quantity / 2) Then
                    si = si & "Q" & Format(Quantity \ 2 + 1, "#0000") & vbCr
                Else
                    si = si & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                si = si & "E"

            ElseIf UPCTypeId = 1 Then   'Generic UPC
                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                ' From type 1 on, the hyphens in the literals are only field separators for
                ' readability. The Replace after the 'E' line removes them, turning
                ' '1B22-0550-0310-015' into 1B2205500310015.
                si = si & "1B22-0550-0310-015" & Left(UPC, 11) & vbCr  'Barra
                si = si & "1B22-0550-0310-230" & Left(UPC, 11) & vbCr  'Barra
                si = si & "1911S000-0010-0150-0200-020" & UPCComments & vbCr    'Treatment
                si = si & "1911S000-0010-2300-0200-020" & UPCComments & vbCr    'Treatment
                si = si & "1911S000-0120-0150-0230-023" & PullDate & vbCr    'Rot
                si = si & "1911S000-0120-2300-0230-023" & PullDate & vbCr    'Rot
                si = si & "4911S000-0350-1800-0430-041" & RetailPrice & vbCr 'Precio
                si = si & "4911S000-0350-3950-0430-041" & RetailPrice & vbCr 'Precio
                si = si & "1911S000-1000-0150-0250-023" & Name & vbCr    'Nombre
                si = si & "1911S000-1000-2300-0250-023" & Name & vbCr    'Nombre
                If Quantity / 2 > Int(Quantity / 2) Then
                    si = si & "Q" & Format(Quantity \ 2 + 1, "#0000") & vbCr
                Else
                    si = si & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                si = si & "E"
                ' This strips every hyphen in the whole script. Hyphens inside Name, PullDate,
                ' RetailPrice and UPCComments are held aside and restored. The hyphens in the
                ' literals only separate the command fields for reading.
                si = si.Replace("-", "")

                'STEMS
            ElseIf UPCTypeId = 4 Then
                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                si = si & "1B22-0370-0310-075" & Left(UPC, 11) & vbCr  'Barra
                si = si & "1B22-0370-0310-290" & Left(UPC, 11) & vbCr  'Barra
                si = si & "1911S000-0150-0850-0210-021" & UPCComments & vbCr    'Treatment
                si = si & "1911S000-0150-3000-0210-021" & UPCComments & vbCr    'Treatment
                si = si & "1911S000-0800-1350-0260-022" & PullDate & vbCr    'Rot
                si = si & "1911S000-0800-3500-0260-022" & PullDate & vbCr    'Rot
                si = si & "1911S000-0800-0850-0260-022" & RetailPrice & vbCr 'Precio
                si = si & "1911S000-0800-3000-0260-022" & RetailPrice & vbCr 'Precio
                si = si & "1911S000-0950-0850-0300-023" & Name & vbCr    'Nombre
                si = si & "1911S000-0950-3000-0300-023" & Name & vbCr    'Nombre
                If Quantity / 2 > Int(Quantity / 2) Then
                    si = si & "Q" & Format(Quantity \ 2 + 1, "#0000") & vbCr
                Else
                    si = si & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                si = si & "E"
                si = si.Replace("-", "")


            ElseIf UPCTypeId = 3 Then   'Deshoje (ORDEN DE COMPRA)

                ' Types 3 and 2 use bracketed <[ ]> commands with apostrophe-delimited fields. The
                ' data lines reuse the two-digit numbers from the definition lines above, with Db
                ' for the two bar codes and Ds for the text fields.
                si = "<[Cl'0396:1020:0364']>" & vbCr
                si = si & "<[Cc]>" & vbCr
                si = si & "<[Fa'0000:0000''1020:0364''A' ]>" & vbCr
                si = si & "<[Fb'0160:0065''00''0''K:3:1''0150''02''''005' ]>" & vbCr
                si = si & "<[Fs'0160:0050''01''00''B:B''0020:0030']>" & vbCr
                si = si & "<[Fs'0480:0220''02''33''B:B''0040:0070']>" & vbCr
                si = si & "<[Fs'0140:0345''03''00''B:B''0020:0028']>" & vbCr
                si = si & "<[Fs'0140:0310''04''00''B:B''0020:0028']>" & vbCr
                si = si & "<[Fb'0695:0065''06''0''K:3:1''0150''02''''005' ]>" & vbCr
                si = si & "<[Fs'0695:0050''07''00''B:B''0020:0030']>" & vbCr
                si = si & "<[Fs'1015:0220''08''33''B:B''0040:0070']>" & vbCr
                si = si & "<[Fs'0675:0345''09''00''B:B''0020:0028']>" & vbCr
                si = si & "<[Fs'0675:0310''10''00''B:B''0020:0028']>" & vbCr
                ' This must run after the definition lines and before the data lines are appended.
                ' The passed-in values stay changed for the rest of the method.
                Name = Name?.Replace("'"c, ChrW(1))
                RetailPrice = RetailPrice?.Replace("'"c, ChrW(1))
                UPCComments = UPCComments?.Replace("'"c, ChrW(1))
                PullDate = PullDate?.Replace("'"c, ChrW(1))
                si = si & "<[Db'00''" & Left(UPC, 11) & "']>" & vbCr
                si = si & "<[Ds'01''" & Name & "']>" & vbCr
                si = si & "<[Ds'02''" & RetailPrice & "']>" & vbCr
                si = si & "<[Ds'03''" & UPCComments & "']>" & vbCr
                ' PullDate is not null-checked here, so Nothing throws NullReferenceException.
                ' 'Display Until' is cut from the value and the fixed caption 'DISPLAY UNTIL ' is
                ' put in front, so 'Display Until X' prints as 'DISPLAY UNTIL  X' with two spaces.
                si = si & "<[Ds'04''DISPLAY UNTIL " & PullDate.Replace("Display Until", "") & "']>" & vbCr
                si = si & "<[Db'06''" & Left(UPC, 11) & "']>" & vbCr
                si = si & "<[Ds'07''" & Name & "']>" & vbCr
                si = si & "<[Ds'08''" & RetailPrice & "']>" & vbCr
                si = si & "<[Ds'09''" & UPCComments & "']>" & vbCr
                si = si & "<[Ds'10''DISPLAY UNTIL " & PullDate.Replace("Display Until", "") & "']>" & vbCr

                ' COMO EN LA DEFINICIÓN DE PRINTERMODEL, tblPrinterModels
                ' SE VAN A USAR SIMBOLOS QUE NO SE PUEDEN ENVIAR EN UN ARCHIVO DE QUERIES - SERIA
                ' "Aquí Qx1000:000'{qty}''' ^XZ'" - AQUI ESTA CONCHAPE
                ' ESO PORQUE SQL SERVER CONSIDERA ESE SIMBOLO ' UNA SECUENCIA DE ESCAPE
                ' PUES ESTA LINEA ESTA AHI PARA QUE NO DE ERROR AL CARGAR LOS SCRIPTS
                If Quantity / 2 > Int(Quantity / 2) Then ' 5/2 = 2.5 > 2? SI
                    ' The print count follows the same halving rule as the Q line of the other
                    ' layouts and is zero-padded to four digits, so Quantity 5 gives 0003.
                    si = si & "<[Pi'" & Format(Quantity \ 2 + 1, "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                Else
                    si = si & "<[Pi'" & Format(CInt(Quantity / 2), "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                End If
                ' Every delimiter apostrophe becomes ʺ after the data has been appended. Apostrophes
                ' in Name, RetailPrice, UPCComments or PullDate are held aside and restored.
                si = si.Replace("'", "ʺ")
                si = si.Replace(ChrW(1), "'"c)

            ElseIf UPCTypeId = 2 Then   'Generic UOC (ORDEN DE COMPRA 4X6 / 102x152 mm)
                si = "<[Cl'0396:1020:0364']>" & vbCr
                si = si & "<[Cc]>" & vbCr
                si = si & "<[Fa'0000:0000''1020:0364''A' ]>" & vbCr
                si = si & "<[Fb'0100:0065''00''0''K:3:1''0150''02''''005' ]>" & vbCr
                si = si & "<[Fs'0100:0050''01''00''B:B''0020:0030']>" & vbCr
                si = si & "<[Fs'0460:0250''02''33''B:B''0040:0070']>" & vbCr
                si = si & "<[Fs'0025:0280''03''00''B:B''0020:0028']>" & vbCr
                si = si & "<[Fs'0175:0330''04''00''B:B''0020:0028']>" & vbCr
                si = si & "<[Fb'0635:0065''06''0''K:3:1''0150''02''''005' ]>" & vbCr
                si = si & "<[Fs'0635:0050''07''00''B:B''0020:0030']>" & vbCr
                si = si & "<[Fs'0995:0250''08''33''B:B''0040:0070']>" & vbCr
                si = si & "<[Fs'0560:0280''09''00''B:B''0020:0028']>" & vbCr
                si = si & "<[Fs'0710:0330''10''00''B:B''0020:0028']>" & vbCr
                Name = Name?.Replace("'"c, ChrW(1))
                RetailPrice = RetailPrice?.Replace("'"c, ChrW(1))
                UPCComments = UPCComments?.Replace("'"c, ChrW(1))
                PullDate = PullDate?.Replace("'"c, ChrW(1))
                si = si & "<[Db'00''" & Left(UPC, 11) & "']>" & vbCr
                si = si & "<[Ds'01''" & Name & "']>" & vbCr
                si = si & "<[Ds'02''" & RetailPrice & "']>" & vbCr
                si = si & "<[Ds'03''" & UPCComments & "']>" & vbCr
                ' Type 2 prints PullDate as given, without the caption that type 3 adds.
                si = si & "<[Ds'04''" & PullDate & "']>" & vbCr
                si = si & "<[Db'06''" & Left(UPC, 11) & "']>" & vbCr
                si = si & "<[Ds'07''" & Name & "']>" & vbCr
                si = si & "<[Ds'08''" & RetailPrice & "']>" & vbCr
                si = si & "<[Ds'09''" & UPCComments & "']>" & vbCr
                si = si & "<[Ds'10''" & PullDate & "']>" & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    si = si & "<[Pi'" & Format(Quantity \ 2 + 1, "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                Else
                    si = si & "<[Pi'" & Format(CInt(Quantity / 2), "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                End If
                si = si.Replace("'", "ʺ")
                si = si.Replace(ChrW(1), "'"c)
            ElseIf UPCTypeId = 5 Then   '102x76 mm (4 x 3 IN)
                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                si = si & "1B22-0550-0350-175" & Left(UPC, 11) & vbCr 'Barra
                si = si & "1911S000-1170-1950-0450-050" & RetailPrice & vbCr               'Precio
                si = si & "1911S000-1020-1780-0280-030" & PullDate & vbCr                  'Fecha de Compra
                si = si & "1911S000-0220-1800-0200-020" & UPCComments & vbCr               'Pais de Origen
                si = si & "1911S000-0080-1850-0260-026" & Name & vbCr    'Nombre
                ' Types 5 and 8 print the full Quantity rather than half of it, so Quantity 5
                ' gives Q0005.
                si = si & "Q" & Format(Quantity, "#0000") & vbCr
                si = si & "E"
                si = si.Replace("-", "")

            ElseIf UPCTypeId = 7 Then

                Dim Size As Integer = 70

                If Name.Length >= 18 Then
                    Size = 40
                End If

                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                si = si & "1B22-0400-0420-290" & Left(UPC, 11) & vbCr  'Barra 2
                si = si & "1B22-0400-0420-077" & Left(UPC, 11) & vbCr  'Barra
                ' After the dash removal, '1911001-0045-0227-Display Until' is sent as
                ' 191100100450227Display Until.
                si = si & "1911A10-0160-0227" & Name & vbCr
                si = si & "1911A10-0160-0014" & Name & vbCr
                si = si & "1911001-0045-0227-Display Until" & vbCr
                si = si & "1911001-0045-0014-Display Until" & vbCr
                si = si & "1911A08-0032-0230" & PullDate & vbCr 'Rot
                si = si & "1911A08-0032-0018" & PullDate & vbCr 'Rot
                If Quantity / 2 > Int(Quantity / 2) Then
                    si = si & "Q" & Format(Quantity \ 2 + 1, "#0000") & vbCr
                Else
                    si = si & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                si = si & "E"
                si = si.Replace("-", "")

            ElseIf UPCTypeId = 10 Then

                Dim Size As Integer = 70

                If Name.Length >= 18 Then
                    Size = 40
                End If

                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                si = si & "1B22-0400-0280-260" & Left(UPC, 11) & vbCr  'Barra 2
                si = si & "1B22-0400-0280-047" & Left(UPC, 11) & vbCr  'Barra
                si = si & "1911A08-0095-0257" & Name & vbCr
                si = si & "1911A08-0095-0044" & Name & vbCr
                ' Type 10 prints UPCComments on the lines where type 7 prints its fixed caption.
                si = si & "1911001-0015-0257" & UPCComments & vbCr
                si = si & "1911001-0015-0044" & UPCComments & vbCr
                si = si & "1911A08-0078-0300" & PullDate & vbCr 'Rot
                si = si & "1911A08-0078-0088" & PullDate & vbCr 'Rot
                If Quantity / 2 > Int(Quantity / 2) Then
                    si = si & "Q" & Format(Quantity \ 2 + 1, "#0000") & vbCr
                Else
                    si = si & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                si = si & "E"
                si = si.Replace("-", "")

                '-------------
            ElseIf UPCTypeId = 6 Then
                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                si = si & "1B22-0550-0310-015" & Left(UPC, 11) & vbCr  'Barra
                si = si & "1B22-0550-0310-230" & Left(UPC, 11) & vbCr  'Barra
                si = si & "1911S000-0010-0150-0230-024" & Name & vbCr    'Nombre
                si = si & "1911S000-0010-2300-0230-024" & Name & vbCr    'Nombre
                si = si & "1911S000-0120-0150-0200-020" & UPCComments & vbCr    'Treatment
                si = si & "1911S000-0120-2300-0200-020" & UPCComments & vbCr    'Treatment
                si = si & "4911S000-0350-1800-0430-041" & RetailPrice & vbCr 'Precio
                si = si & "4911S000-0350-3950-0430-041" & RetailPrice & vbCr 'Precio
                si = si & "1911S000-1000-0150-0270-025" & PullDate & vbCr    'Rot
                si = si & "1911S000-1000-2300-0270-025" & PullDate & vbCr    'Rot
                If Quantity / 2 > Int(Quantity / 2) Then
                    si = si & "Q" & Format(Quantity \ 2 + 1, "#0000") & vbCr
                Else
                    si = si & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                si = si & "E"
                si = si.Replace("-", "")

                '------------- Paquete de 3

            ElseIf UPCTypeId = 8 Then   '102x76 mm (4 x 3 IN)
                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                si = si & "2B33-0550-1840-265" & Left(UPC, 11) & vbCr 'Barra
                si = si & "2911S000-1350-3350-0200-020" & UPCComments & vbCr    'Treatment
                Try
                    ' PullDate is split on ':' into two lines, and the first keeps a trailing ':',
                    ' so 'AB: CD' prints 'AB:' and 'CD'. Without a ':' the second GetValue throws,
                    ' the empty Catch skips that line, and only the first line remains. A Nothing
                    ' PullDate skips both lines.
                    si = si & "1911S000-1320-0500-0270-025" & CStr(PullDate.Split(":").GetValue(0)).Trim & ":" & vbCr                      'Mes y ano vencimiento
                    si = si & "1911S000-1150-0450-0270-025" & CStr(PullDate.Split(":").GetValue(1)).Trim & vbCr               'Fecha de Compra
                Catch
                End Try

                arr = Name.Split(" ")

                ' A name under 14 characters prints whole on one line, and a single word of 14 or
                ' more characters is cut to 14. Anything else is wrapped onto two lines below.
                If Name.Length < 14 Then
                    si = si & "1911S000-1540-1700-0290-026" & Name & vbCr  'Nombre
                ElseIf arr.Length = 1 Then
                    si = si & "1911S000-1540-1700-0290-026" & Left(Name, 14) & vbCr 'Nombre
                Else
                    strName = ""
                    strName2 = ""
                    ' vez is an Integer, so False stores 0 and True stores -1; it marks that the
                    ' first line is full.
                    vez = False

                    ' Words fill the first line while the line so far plus the next word stays
                    ' under 14 characters. The first word that does not fit, and every word after
                    ' it, goes to the second line, which is cut to 14. For "Mixed Bouquet Deluxe",
                    ' "Mixed Bouquet" is 13 characters and stays on line one, and "Deluxe" moves
                    ' down. A first word of 14 or more characters stays on the first line, cut to 14.
                    For i = 0 To arr.Length - 1
                        If vez = False Then
                            If (strName & arr(i).Trim).Length < 14 OrElse strName.Trim = "" Then
                                strName = strName & arr(i).Trim & " "
                            Else
                                vez = True
                                strName2 = strName2 & arr(i).Trim & " "
                            End If
                        ElseIf vez = True Then
                            strName2 = strName2 & arr(i).Trim & " "
                        End If
                    Next
                    si = si & "1911S000-1540-1700-0290-026" & Left(strName.Trim, 14) & vbCr
                    ' The second line is cut to 14 characters before trimming, so any words beyond
                    ' 14 characters are lost.
                    si = si & "1911S000-1400-1700-0290-026" & Left(strName2, 14).Trim & vbCr
                End If

                ' The price line follows the name lines whichever branch ran, and Q then uses the
                ' full Quantity.
                si = si & "1911S000-0950-1700-0900-060" & RetailPrice & vbCr                        'Precio
                si = si & "Q" & Format(Quantity, "#0000") & vbCr
                si = si & "E"
                si = si.Replace("-", "")

            End If
            ' Restores the data hyphens held as ChrW(3) once every dash removal above has run. For
            ' types 0, 2 and 3, which strip no dashes, it simply undoes the substitution at the
            ' top. The ?. keeps a Nothing result from an unknown UPCTypeId from throwing.
            si = si?.Replace(ChrW(3), "-"c)

        End If

        Return (si)
    End Function


#Region "Printer Module"

    ''' <summary>
    ''' Reads one printer model row into a PrinterModel exactly as GetPrinterModel does, including
    ''' the throw when no row matches. It overloads GetPrinterModels, whose parameterless form
    ''' returns every model as a DataTable.
    ''' </summary>
    Public Function GetPrinterModels(ByVal PrinterModelId As Integer) As PrinterModel

        ' ESTA FUNCIÓN FUE CREADA CON UN SOLO PROPÓSITO: GENERAR NUEVAS PLANTILLAS DE PRINTERMODEL
        ' PARA JalriNo.Tools.CreateTemplates.

        Dim strSQL As String = ""
        Dim dbConnection As SqlConnection = New SqlConnection(MyBase.dbCnnString)
        Dim Comm As New SqlCommand
        Dim dr As SqlDataReader

        Dim PrinterModel As New PrinterModel

        strSQL = "SELECT * FROM tblPrinterModels "
        strSQL = strSQL & " WHERE PrinterModelId = " & PrinterModelId.ToString

        Comm.Connection = dbConnection
        Comm.Connection.Open()

        Comm.CommandType = CommandType.Text
        Comm.CommandText = strSQL

        dr = Comm.ExecuteReader

        Try

            dr.Read()

            PrinterModel.Id = dr("PrinterModelId")
            PrinterModel.Name = dr("Name")

            If dr("StartSymbol") Is DBNull.Value Then
                PrinterModel.StartSymbol = Nothing
            Else
                PrinterModel.StartSymbol = dr("StartSymbol")
            End If

            If dr("EndSymbol") Is DBNull.Value Then
                PrinterModel.EndSymbol = Nothing
            Else
                PrinterModel.EndSymbol = dr("EndSymbol")
            End If

            If dr("QuantitySymbol") Is DBNull.Value Then
                PrinterModel.QuantitySymbol = Nothing
            Else
                PrinterModel.QuantitySymbol = dr("QuantitySymbol")
            End If


        Catch ex As Exception
            Throw ex
        Finally
            If dr IsNot Nothing AndAlso dr.IsClosed = False Then
                dr.Close()
            End If
            dbConnection.Close()
            dbConnection.Dispose()
            Comm.Dispose()
        End Try

        Return PrinterModel

    End Function

    ''' <summary>
    ''' Builds UPC label text for the PrinterModel type from BusinessEntities. This overload fetches
    ''' no template: si is still Nothing when tested below, and VB compares Nothing as equal to "",
    ''' so the text always comes from the fixed layouts. Each layout is the same as the matching
    ''' UPCTypeId case in the other overload.
    ''' </summary>
    Public Function GetUPCText(ByVal PrinterModel As BusinessEntities.PrinterModel, ByVal UPCTypeId As Integer, ByVal Name As String, ByVal UPC As String, ByVal RetailPrice As String, ByVal PullDate As String, ByVal Slot As String, ByVal UPCComments As String, ByVal Quantity As Integer, ByVal PullDate2 As String) As String

        Dim si, UPCSourceText, strName, strName2 As String
        Dim arr() As String
        Dim i, vez As Integer

        Try
            UPCSourceText = System.Configuration.ConfigurationSettings.AppSettings("UpcProductSourceText")
        Catch ex As Exception
            UPCSourceText = ""
        End Try

        ' As in the other overload, empty comments fall back to the UpcProductSourceText setting.
        If String.IsNullOrEmpty(UPCComments) Then
            UPCComments = UPCSourceText
        End If

        ' DIVIDIR NAME EN 2
        strName2 = ""

        If Not String.IsNullOrEmpty(Name) Then
            If Name.IndexOf(";") <> -1 Then
                Dim shortNames() As String = Name.Split(";")
                Name = shortNames(0).Trim()
                strName2 = shortNames(1).Trim()
            End If
        Else
            Name = ""
            strName2 = ""
        End If


        If (si <> "") Then

            ' REEMPLAZOS
            si = si.Replace("<PullDate>", PullDate)
            si = si.Replace("<PullDate2>", PullDate2)
            si = si.Replace("<Product>", Name)
            si = si.Replace("<Product2>", strName2)
            si = si.Replace("<Slot>", Slot)
            si = si.Replace("<RetailPrice>", RetailPrice)
            si = si.Replace("<UpcComment>", UPCComments)
            si = si.Replace("<UPC>", UPC)

            ' CREAR BLOQUE DE CODIGO REPETIDO
            si = PrinterModel.StartSymbol & si & PrinterModel.QuantitySymbol & Quantity.ToString & PrinterModel.EndSymbol


        Else
            ' Hyphens in the data are held aside from the dash removal below and restored at the end.
            UPCComments = UPCComments?.Replace("-"c, ChrW(3))
            PullDate = PullDate?.Replace("-"c, ChrW(3))
            RetailPrice = RetailPrice?.Replace("-"c, ChrW(3))
            Name = Name?.Replace("-"c, ChrW(3))
            ' Each branch below is identical to the matching UPCTypeId branch of the other
            ' overload, so both give the same text for the same inputs when no template applies.
            If UPCTypeId = 0 Then   'Deshoje
                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                si = si & "1B33" & "036" & "00" & "250" & "240" & Left(UPC, 11) & vbCr    'Barra
                si = si & "1B33" & "036" & "00" & "250" & "022" & Left(UPC, 11) & vbCr    'Barra
                si = si & "1911S000" & "0750" & "2350" & "0270" & "0024" & Name & vbCr    'Nombre
                si = si & "1911S000" & "0750" & "0200" & "0270" & "0024" & Name & vbCr    'Nombre
                si = si & "1911S000" & "0100" & "2990" & "0200" & "0025" & vbCr           'Here buy
                si = si & "1911S000" & "0100" & "0860" & "0200" & "0025" & vbCr           'Here buy
                si = si & "1911S000" & "0100" & "2350" & "0300" & "0035" & RetailPrice & vbCr     'Precio
                si = si & "1911S000" & "0100" & "0200" & "0300" & "0035" & RetailPrice & vbCr     'Precio
                si = si & "1911S000" & "0000" & "2640" & "0200" & "0020" & UPCComments & vbCr        'Treatment
                si = si & "1911S000" & "0000" & "0500" & "0200" & "0020" & UPCComments & vbCr        'Treatment
                si = si & "1911S000" & "0100" & "3550" & "0200" & "0020" & PullDate & vbCr    'Rot
                si = si & "1911S000" & "0100" & "1380" & "0200" & "0020" & PullDate & vbCr    'Rot
                ' Half of Quantity rounded up, as in every layout here except types 5 and 8, so 7
                ' gives 4.
                If Quantity / 2 > Int(Quantity / 2) Then
                    si = si & "Q" & Format(Quantity \ 2 + 1, "#0000") & vbCr
                Else
                    si = si & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                si = si & "E"

            ElseIf UPCTypeId = 1 Then   'Generic UPC
                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                si = si & "1B22-0550-0310-015" & Left(UPC, 11) & vbCr  'Barra
                si = si & "1B22-0550-0310-230" & Left(UPC, 11) & vbCr  'Barra
                si = si & "1911S000-0010-0150-0200-020" & UPCComments & vbCr    'Treatment
                si = si & "1911S000-0010-2300-0200-020" & UPCComments & vbCr    'Treatment
                si = si & "1911S000-0120-0150-0230-023" & PullDate & vbCr    'Rot
                si = si & "1911S000-0120-2300-0230-023" & PullDate & vbCr    'Rot
                si = si & "4911S000-0350-1800-0430-041" & RetailPrice & vbCr 'Precio
                si = si & "4911S000-0350-3950-0430-041" & RetailPrice & vbCr 'Precio
                si = si & "1911S000-1000-0150-0250-023" & Name & vbCr    'Nombre
                si = si & "1911S000-1000-2300-0250-023" & Name & vbCr    'Nombre
                If Quantity / 2 > Int(Quantity / 2) Then
                    si = si & "Q" & Format(Quantity \ 2 + 1, "#0000") & vbCr
                Else
                    si = si & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                si = si & "E"
                ' Literal hyphens are removed here. Data hyphens have been held as ChrW(3) since
                ' the top of the Else branch, so they survive and come back at the end.
                si = si.Replace("-", "")

                'STEMS
            ElseIf UPCTypeId = 4 Then
                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                si = si & "1B22-0370-0310-075" & Left(UPC, 11) & vbCr  'Barra
                si = si & "1B22-0370-0310-290" & Left(UPC, 11) & vbCr  'Barra
                si = si & "1911S000-0150-0850-0210-021" & UPCComments & vbCr    'Treatment
                si = si & "1911S000-0150-3000-0210-021" & UPCComments & vbCr    'Treatment
                si = si & "1911S000-0800-1350-0260-022" & PullDate & vbCr    'Rot
                si = si & "1911S000-0800-3500-0260-022" & PullDate & vbCr    'Rot
                si = si & "1911S000-0800-0850-0260-022" & RetailPrice & vbCr 'Precio
                si = si & "1911S000-0800-3000-0260-022" & RetailPrice & vbCr 'Precio
                si = si & "1911S000-0950-0850-0300-023" & Name & vbCr    'Nombre
                si = si & "1911S000-0950-3000-0300-023" & Name & vbCr    'Nombre
                If Quantity / 2 > Int(Quantity / 2) Then
                    si = si & "Q" & Format(Quantity \ 2 + 1, "#0000") & vbCr
                Else
                    si = si & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                si = si & "E"
                si = si.Replace("-", "")


            ElseIf UPCTypeId = 3 Then   'Deshoje (ORDEN DE COMPRA)

                ' Apostrophe-delimited commands, as in type 3 of the other overload. Data
                ' apostrophes move to ChrW(1) before the data lines and are restored after the
                ' delimiter swap.
                si = "<[Cl'0396:1020:0364']>" & vbCr
                si = si & "<[Cc]>" & vbCr
                si = si & "<[Fa'0000:0000''1020:0364''A' ]>" & vbCr
                si = si & "<[Fb'0160:0065''00''0''K:3:1''0150''02''''005' ]>" & vbCr
                si = si & "<[Fs'0160:0050''01''00''B:B''0020:0030']>" & vbCr
                si = si & "<[Fs'0480:0220''02''33''B:B''0040:0070']>" & vbCr
                si = si & "<[Fs'0140:0345''03''00''B:B''0020:0028']>" & vbCr
                si = si & "<[Fs'0140:0310''04''00''B:B''0020:0028']>" & vbCr
                si = si & "<[Fb'0695:0065''06''0''K:3:1''0150''02''''005' ]>" & vbCr
                si = si & "<[Fs'0695:0050''07''00''B:B''0020:0030']>" & vbCr
                si = si & "<[Fs'1015:0220''08''33''B:B''0040:0070']>" & vbCr
                si = si & "<[Fs'0675:0345''09''00''B:B''0020:0028']>" & vbCr
                si = si & "<[Fs'0675:0310''10''00''B:B''0020:0028']>" & vbCr
                Name = Name?.Replace("'"c, ChrW(1))
                RetailPrice = RetailPrice?.Replace("'"c, ChrW(1))
                UPCComments = UPCComments?.Replace("'"c, ChrW(1))
                PullDate = PullDate?.Replace("'"c, ChrW(1))
                si = si & "<[Db'00''" & Left(UPC, 11) & "']>" & vbCr
                si = si & "<[Ds'01''" & Name & "']>" & vbCr
                si = si & "<[Ds'02''" & RetailPrice & "']>" & vbCr
                si = si & "<[Ds'03''" & UPCComments & "']>" & vbCr
                ' A Nothing PullDate throws here, because Replace is called on it directly.
                si = si & "<[Ds'04''DISPLAY UNTIL " & PullDate.Replace("Display Until", "") & "']>" & vbCr
                si = si & "<[Db'06''" & Left(UPC, 11) & "']>" & vbCr
                si = si & "<[Ds'07''" & Name & "']>" & vbCr
                si = si & "<[Ds'08''" & RetailPrice & "']>" & vbCr
                si = si & "<[Ds'09''" & UPCComments & "']>" & vbCr
                si = si & "<[Ds'10''DISPLAY UNTIL " & PullDate.Replace("Display Until", "") & "']>" & vbCr

                ' COMO EN LA DEFINICIÓN DE PRINTERMODEL, tblPrinterModels
                ' SE VAN A USAR SIMBOLOS QUE NO SE PUEDEN ENVIAR EN UN ARCHIVO DE QUERIES - SERIA
                ' "Aquí Qx1000:000'{qty}''' ^XZ'" - AQUI ESTA CONCHAPE
                ' ESO PORQUE SQL SERVER CONSIDERA ESE SIMBOLO ' UNA SECUENCIA DE ESCAPE
                ' PUES ESTA LINEA ESTA AHI PARA QUE NO DE ERROR AL CARGAR LOS SCRIPTS
                If Quantity / 2 > Int(Quantity / 2) Then ' 5/2 = 2.5 > 2? SI
                    si = si & "<[Pi'" & Format(Quantity \ 2 + 1, "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                Else
                    si = si & "<[Pi'" & Format(CInt(Quantity / 2), "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                End If
                ' At this point every apostrophe left in the text is a delimiter, and each becomes
                ' ʺ. The next line turns ChrW(1) back into the data apostrophes.
                si = si.Replace("'", "ʺ")
                si = si.Replace(ChrW(1), "'"c)

            ElseIf UPCTypeId = 2 Then   'Generic UOC (ORDEN DE COMPRA 4X6 / 102x152 mm)
                si = "<[Cl'0396:1020:0364']>" & vbCr
                si = si & "<[Cc]>" & vbCr
                si = si & "<[Fa'0000:0000''1020:0364''A' ]>" & vbCr
                si = si & "<[Fb'0100:0065''00''0''K:3:1''0150''02''''005' ]>" & vbCr
                si = si & "<[Fs'0100:0050''01''00''B:B''0020:0030']>" & vbCr
                si = si & "<[Fs'0460:0250''02''33''B:B''0040:0070']>" & vbCr
                si = si & "<[Fs'0025:0280''03''00''B:B''0020:0028']>" & vbCr
                si = si & "<[Fs'0175:0330''04''00''B:B''0020:0028']>" & vbCr
                si = si & "<[Fb'0635:0065''06''0''K:3:1''0150''02''''005' ]>" & vbCr
                si = si & "<[Fs'0635:0050''07''00''B:B''0020:0030']>" & vbCr
                si = si & "<[Fs'0995:0250''08''33''B:B''0040:0070']>" & vbCr
                si = si & "<[Fs'0560:0280''09''00''B:B''0020:0028']>" & vbCr
                si = si & "<[Fs'0710:0330''10''00''B:B''0020:0028']>" & vbCr
                Name = Name?.Replace("'"c, ChrW(1))
                RetailPrice = RetailPrice?.Replace("'"c, ChrW(1))
                UPCComments = UPCComments?.Replace("'"c, ChrW(1))
                PullDate = PullDate?.Replace("'"c, ChrW(1))
                si = si & "<[Db'00''" & Left(UPC, 11) & "']>" & vbCr
                si = si & "<[Ds'01''" & Name & "']>" & vbCr
                si = si & "<[Ds'02''" & RetailPrice & "']>" & vbCr
                si = si & "<[Ds'03''" & UPCComments & "']>" & vbCr
                si = si & "<[Ds'04''" & PullDate & "']>" & vbCr
                si = si & "<[Db'06''" & Left(UPC, 11) & "']>" & vbCr
                si = si & "<[Ds'07''" & Name & "']>" & vbCr
                si = si & "<[Ds'08''" & RetailPrice & "']>" & vbCr
                si = si & "<[Ds'09''" & UPCComments & "']>" & vbCr
                si = si & "<[Ds'10''" & PullDate & "']>" & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    si = si & "<[Pi'" & Format(Quantity \ 2 + 1, "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                Else
                    si = si & "<[Pi'" & Format(CInt(Quantity / 2), "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                End If
                si = si.Replace("'", "ʺ")
                si = si.Replace(ChrW(1), "'"c)
            ElseIf UPCTypeId = 5 Then   '102x76 mm (4 x 3 IN)
                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                si = si & "1B22-0550-0350-175" & Left(UPC, 11) & vbCr 'Barra
                si = si & "1911S000-1170-1950-0450-050" & RetailPrice & vbCr               'Precio
                si = si & "1911S000-1020-1780-0280-030" & PullDate & vbCr                  'Fecha de Compra
                si = si & "1911S000-0220-1800-0200-020" & UPCComments & vbCr               'Pais de Origen
                si = si & "1911S000-0080-1850-0260-026" & Name & vbCr    'Nombre
                ' Full Quantity, not halved, so 3 gives Q0003.
                si = si & "Q" & Format(Quantity, "#0000") & vbCr
                si = si & "E"
                si = si.Replace("-", "")

            ElseIf UPCTypeId = 7 Then

                Dim Size As Integer = 70

                If Name.Length >= 18 Then
                    Size = 40
                End If

                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                si = si & "1B22-0400-0420-290" & Left(UPC, 11) & vbCr  'Barra 2
                si = si & "1B22-0400-0420-077" & Left(UPC, 11) & vbCr  'Barra
                si = si & "1911A10-0160-0227" & Name & vbCr
                si = si & "1911A10-0160-0014" & Name & vbCr
                si = si & "1911001-0045-0227-Display Until" & vbCr
                si = si & "1911001-0045-0014-Display Until" & vbCr
                si = si & "1911A08-0032-0230" & PullDate & vbCr 'Rot
                si = si & "1911A08-0032-0018" & PullDate & vbCr 'Rot
                If Quantity / 2 > Int(Quantity / 2) Then
                    si = si & "Q" & Format(Quantity \ 2 + 1, "#0000") & vbCr
                Else
                    si = si & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                si = si & "E"
                si = si.Replace("-", "")

            ElseIf UPCTypeId = 10 Then

                Dim Size As Integer = 70

                If Name.Length >= 18 Then
                    Size = 40
                End If

                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                si = si & "1B22-0400-0280-260" & Left(UPC, 11) & vbCr  'Barra 2
                si = si & "1B22-0400-0280-047" & Left(UPC, 11) & vbCr  'Barra
                si = si & "1911A08-0095-0257" & Name & vbCr
                si = si & "1911A08-0095-0044" & Name & vbCr
                si = si & "1911001-0015-0257" & UPCComments & vbCr
                si = si & "1911001-0015-0044" & UPCComments & vbCr
                si = si & "1911A08-0078-0300" & PullDate & vbCr 'Rot
                si = si & "1911A08-0078-0088" & PullDate & vbCr 'Rot
                If Quantity / 2 > Int(Quantity / 2) Then
                    si = si & "Q" & Format(Quantity \ 2 + 1, "#0000") & vbCr
                Else
                    si = si & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                si = si & "E"
                si = si.Replace("-", "")

                '-------------
            ElseIf UPCTypeId = 6 Then
                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                si = si & "1B22-0550-0310-015" & Left(UPC, 11) & vbCr  'Barra
                si = si & "1B22-0550-0310-230" & Left(UPC, 11) & vbCr  'Barra
                si = si & "1911S000-0010-0150-0230-024" & Name & vbCr    'Nombre
                si = si & "1911S000-0010-2300-0230-024" & Name & vbCr    'Nombre
                si = si & "1911S000-0120-0150-0200-020" & UPCComments & vbCr    'Treatment
                si = si & "1911S000-0120-2300-0200-020" & UPCComments & vbCr    'Treatment
                si = si & "4911S000-0350-1800-0430-041" & RetailPrice & vbCr 'Precio
                si = si & "4911S000-0350-3950-0430-041" & RetailPrice & vbCr 'Precio
                si = si & "1911S000-1000-0150-0270-025" & PullDate & vbCr    'Rot
                si = si & "1911S000-1000-2300-0270-025" & PullDate & vbCr    'Rot
                If Quantity / 2 > Int(Quantity / 2) Then
                    si = si & "Q" & Format(Quantity \ 2 + 1, "#0000") & vbCr
                Else
                    si = si & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                si = si & "E"
                si = si.Replace("-", "")

                '------------- Paquete de 3

            ElseIf UPCTypeId = 8 Then   '102x76 mm (4 x 3 IN)
                si = Chr(2) & "Kf0040"
                si = si & Chr(2) & "L"
                si = si & "D11" & vbCr
                si = si & "2B33-0550-1840-265" & Left(UPC, 11) & vbCr 'Barra
                si = si & "2911S000-1350-3350-0200-020" & UPCComments & vbCr    'Treatment
                Try
                    ' Same ':' split as type 8 in the other overload, so a value with no ':' keeps
                    ' only its first line.
                    si = si & "1911S000-1320-0500-0270-025" & CStr(PullDate.Split(":").GetValue(0)).Trim & ":" & vbCr                      'Mes y ano vencimiento
                    si = si & "1911S000-1150-0450-0270-025" & CStr(PullDate.Split(":").GetValue(1)).Trim & vbCr               'Fecha de Compra
                Catch
                End Try

                arr = Name.Split(" ")

                If Name.Length < 14 Then
                    si = si & "1911S000-1540-1700-0290-026" & Name & vbCr  'Nombre
                ElseIf arr.Length = 1 Then
                    si = si & "1911S000-1540-1700-0290-026" & Left(Name, 14) & vbCr 'Nombre
                Else
                    strName = ""
                    strName2 = ""
                    vez = False

                    ' For example, with 'Large Tulip Arrangement', 'Large Tulip' is 11 characters,
                    ' and adding 'Arrangement' would exceed 14. Line one is therefore 'Large
                    ' Tulip' and line two is 'Arrangement'.
                    For i = 0 To arr.Length - 1
                        If vez = False Then
                            If (strName & arr(i).Trim).Length < 14 OrElse strName.Trim = "" Then
                                strName = strName & arr(i).Trim & " "
                            Else
                                vez = True
                                strName2 = strName2 & arr(i).Trim & " "
                            End If
                        ElseIf vez = True Then
                            strName2 = strName2 & arr(i).Trim & " "
                        End If
                    Next
                    si = si & "1911S000-1540-1700-0290-026" & Left(strName.Trim, 14) & vbCr
                    si = si & "1911S000-1400-1700-0290-026" & Left(strName2, 14).Trim & vbCr
                End If

                si = si & "1911S000-0950-1700-0900-060" & RetailPrice & vbCr                        'Precio
                si = si & "Q" & Format(Quantity, "#0000") & vbCr
                si = si & "E"
                si = si.Replace("-", "")

            End If
            ' Same restore as in the other overload; a Nothing si passes through unchanged.
            si = si?.Replace(ChrW(3), "-"c)

        End If

        Return (si)
    End Function
#End Region

#Region "Print Labels"
    ''' <summary>
    ''' Sends the assembled label text as one spool job to PrinterName, using the same call sequence
    ''' as the public Print(PrinterName, Text). False comes only from a zero OpenPrinter result or
    ''' an exception. PrintShippingLabels returns this value as its own result.
    ''' </summary>
    Private Function PrintLabels(ByVal PrinterName As String, ByVal Text As String) As Boolean

        Dim lngRet, i As Integer
        Dim hPrinter As IntPtr

        Try
            lngRet = OpenPrinter(PrinterName, hPrinter, 0)
            ' Every later call needs the handle. When OpenPrinter fails nothing has been started
            ' yet, so returning at once leaves no job behind.
            If lngRet = False Then Return False

            Dim DocInfo As DOC_INFO_1
            Dim JobId, BytesWritten As Integer

            DocInfo.pDocName = "MyDoc"
            DocInfo.pOutputFile = Nothing
            DocInfo.pDatatype = Nothing

            JobId = StartDocPrinter(hPrinter, 1, DocInfo)
            lngRet = StartPagePrinter(hPrinter)
            ' Control characters such as Chr(2) pass through the ANSI marshalling as single bytes,
            ' so the label commands reach the printer as built.
            lngRet = WritePrinter(hPrinter, Text, Len(Text), BytesWritten)
            lngRet = EndPagePrinter(hPrinter)
            lngRet = EndDocPrinter(hPrinter)
            lngRet = ClosePrinter(hPrinter)

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function
#End Region


#End Region



End Class

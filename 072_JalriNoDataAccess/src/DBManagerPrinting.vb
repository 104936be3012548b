' Looks up printers, printer models and label scripts in SQL Server tables, turns product and
' order data into label command text, and sends that text as a raw job to a Windows printer
' through winspool. PrintUPCs gathers name, UPC, price, pull date and quantity from a production
' work order line and hands them to GetUPCText. It passes any non-empty result to PrintLabels.
' GetUPCText first asks GetUPCLabelTemplate for a stored script: a script is filled by placeholder
' replacement, and without one a built-in layout is chosen by label type. Every database method
' opens its own connection from ConnString and closes it in Finally, so the methods share no state
' and need no call order.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports System.Runtime.InteropServices
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Adds printing queries to the base class, which supplies ConnString, Cast and FormatSQLString as
''' used below.
''' </summary>
Public Class DBManagerPrinting
    Inherits JalriNo.Common.DataAccess.DBManagerCommon
    ''' <summary>
    ''' Raw spooler entry points. Declare without a character-set keyword marshals strings as ANSI,
    ''' which is why OpenPrinterA is named explicitly, and the String handed to WritePrinter reaches
    ''' the printer as ANSI bytes.
    ''' </summary>
    Private Declare Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" _
        (ByVal pPrinterName As String, ByRef phPrinter As IntPtr, ByVal pDefault As Integer) As Integer
    Private Declare Function StartDocPrinter Lib "winspool.drv" Alias "StartDocPrinterA" _
        (ByVal hPrinter As IntPtr, ByVal Level As Integer, ByRef pDocInfo As DOC_INFO_1) As Integer
    Private Declare Function StartPagePrinter Lib "winspool.drv" _
        (ByVal hPrinter As IntPtr) As Integer
    Private Declare Function WritePrinter Lib "winspool.drv" _
        (ByVal hPrinter As IntPtr, ByVal pBuf As String, ByVal cdBuf As Integer, _
        ByRef pcWritten As Integer) As Integer
    Private Declare Function EndDocPrinter Lib "winspool.drv" _
        (ByVal hPrinter As IntPtr) As Integer
    Private Declare Function EndPagePrinter Lib "winspool.drv" _
        (ByVal hPrinter As IntPtr) As Integer
    Private Declare Function ClosePrinter Lib "winspool.drv" _
        (ByVal hPrinter As IntPtr) As Integer


    ''' <summary>
    ''' Mirrors the Win32 DOC_INFO_1 layout field for field and is passed ByRef, so StartDocPrinter
    ''' receives a pointer to it. A Nothing pOutputFile sends the job to the printer rather than to
    ''' a file.
    ''' </summary>
    Private Structure DOC_INFO_1
        Dim pDocName As String
        Dim pOutputFile As String
        Dim pDatatype As String
    End Structure

    ''' <summary>
    ''' Sends Text as a single one-page document to the named printer. The result is False only when
    ''' OpenPrinter returns 0 or a call throws. The return codes of the later spooler calls are not
    ''' inspected, so True means the job was handed to the spooler without an exception, not that it
    ''' printed. PrintLabels repeats the same sequence as an instance method.
    ''' </summary>
    Public Shared Function Print(ByVal PrinterName As String, ByVal Text As String) As Boolean
        Dim lhPrinter As IntPtr, lResult, lReturn, lpcWritten As Integer
        Dim MyDocInfo As DOC_INFO_1
        Try
            ' pDefault 0 passes a null defaults pointer, so the printer opens with its own
            ' settings; lhPrinter receives the handle that every later call uses.
            lReturn = OpenPrinter(PrinterName, lhPrinter, 0)
            If lReturn = 0 Then
                ' No handle was obtained, so there is nothing to close.
                Return False
            End If
            With MyDocInfo
                ' The document name only labels the job in the print queue.
                .pDocName = "MyDoc"
                .pOutputFile = Nothing
                .pDatatype = Nothing
            End With
            ' Level 1 tells the spooler to read the DOC_INFO_1 structure. The calls that follow
            ' keep the required nesting: the document wraps the page, the page wraps the write,
            ' and the handle is closed last because every call before it needs the handle.
            lResult = StartDocPrinter(lhPrinter, 1, MyDocInfo)
            StartPagePrinter(lhPrinter)
            ' Len(Text) is a character count; with ANSI marshalling on a single-byte code page it
            ' equals the number of bytes written. Control characters such as Chr(2) and vbCr go
            ' through as ordinary data.
            WritePrinter(lhPrinter, Text, Len(Text), lpcWritten)
            EndPagePrinter(lhPrinter)
            EndDocPrinter(lhPrinter)
            ClosePrinter(lhPrinter)

            Return True
        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Copies the names of the installed printers into an array, in the order InstalledPrinters
    ''' enumerates them. With no printers installed the loop never runs and the method returns
    ''' Nothing rather than an empty array, so callers must check for Nothing.
    ''' </summary>
    Public Shared Function GetPrintersInstalled() As String()
        Dim Printers() As String
        Dim Item As String
        Dim X As Integer = 0
        For Each Item In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            ' ReDim Preserve copies the array for each name, growing it to X + 1 slots before the
            ' name is stored at index X.
            ReDim Preserve Printers(X)
            Printers(X) = Item
            X += 1
        Next
        Return Printers
    End Function

    ''' <summary>
    ''' Turns readable tokens into control characters: &lt;ESC&gt; becomes character 27, &lt;STX&gt;
    ''' character 2 and &lt;ETX&gt; character 3, so "&lt;STX&gt;L" becomes Chr(2) followed by "L".
    ''' String.Replace is case-sensitive, so "&lt;stx&gt;" stays as text.
    ''' </summary>
    Public Shared Function ReplaceSpecialChars(ByVal Text As String) As String
        Text = Text.Replace("<ESC>", Chr(27))
        Text = Text.Replace("<STX>", Chr(2))
        Text = Text.Replace("<ETX>", Chr(3))
        Return Text
    End Function

    ''' <summary>
    ''' Passes the connection string to the base class, whose ConnString every query below uses to
    ''' open a fresh connection.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

    ''' <summary>
    ''' Finds the printer for a printing task, optionally narrowed to a storage zone, and returns
    ''' Nothing when no row matches. The row read by LoadPrinter comes either from
    ''' tblPrintingTaskAndStorageZones or from tblPrintingTasks, so both tables must expose Printer
    ''' and PrinterModelId columns.
    ''' </summary>
    Public Function GetPrinterByPrintingTaskAndZone(ByVal PrintingTaskName As String, ByVal ZoneId As Integer) As BusinessEntities.Printer
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim Result As BusinessEntities.Printer = Nothing

        ' The connection opens before the Try, so a connection error reaches the caller directly.
        Connection.Open()
        Cmd.Connection = Connection

        Try
            ' The one parameter stays on Cmd for every CommandText assigned below, so each of the
            ' later queries can refer to @PrintingTaskName without adding it again.
            Cmd.Parameters.AddWithValue("@PrintingTaskName", PrintingTaskName.Trim)
            ' Zero counts as a real zone; only a negative ZoneId skips the zone checks and reads
            ' the task row directly.
            If Not ZoneId < 0 Then
                Cmd.CommandText = " SELECT AllowSpecificZones  FROM tblPrintingTasks  WHERE Name = @PrintingTaskName"
                ' With no task row, ExecuteScalar gives Nothing, and the task query below then
                ' finds no row either. Only a non-null AllowSpecificZones value that converts to
                ' True takes the zone path.
                Dim AllowSpecificZones As Object = Cmd.ExecuteScalar
                If AllowSpecificZones IsNot Nothing AndAlso Not AllowSpecificZones Is DBNull.Value AndAlso CBool(AllowSpecificZones) Then
                    ' COUNT returns a number even when nothing matches, so Integer.Parse gets text
                    ' such as "0". The row query below uses the same join and filter, so the row
                    ' that was counted is the row that gets read.
                    Cmd.CommandText = " SELECT IsNull(Count(*),0)  FROM tblPrintingTaskAndStorageZones INNER JOIN tblPrintingTasks   ON tblPrintingTaskAndStorageZones.PrintingTaskId = tblPrintingTasks.PrintingTaskId  WHERE tblPrintingTasks.Name = @PrintingTaskName   AND tblPrintingTaskAndStorageZones.StorageZoneId = " & ZoneId.ToString
                    Dim ZoneCount As Integer = Integer.Parse(CStr(Cmd.ExecuteScalar))
                    ' Only exactly one link selects the zone-specific printer. Zero links, or two
                    ' or more for the same task and zone, fall back to the task's own row. For
                    ' example, ZoneId 5 with one matching link reads that link row, while a count
                    ' of 2 reads tblPrintingTasks.
                    If ZoneCount = 1 Then
                        Cmd.CommandText = " SELECT tblPrintingTaskAndStorageZones.*  FROM tblPrintingTaskAndStorageZones INNER JOIN tblPrintingTasks   ON tblPrintingTaskAndStorageZones.PrintingTaskId = tblPrintingTasks.PrintingTaskId  WHERE tblPrintingTasks.Name = @PrintingTaskName   AND tblPrintingTaskAndStorageZones.StorageZoneId = " & ZoneId.ToString
                    Else
                        Cmd.CommandText = " SELECT *  FROM tblPrintingTasks  WHERE Name = @PrintingTaskName"
                    End If
                Else
                    Cmd.CommandText = " SELECT *  FROM tblPrintingTasks  WHERE Name = @PrintingTaskName"
                End If
            Else
                Cmd.CommandText = " SELECT *  FROM tblPrintingTasks  WHERE Name = @PrintingTaskName"
            End If
            ' Only the first row is used; with no row, Result stays Nothing.
            DataReader = Cmd.ExecuteReader
            If DataReader.Read() Then
                ' LoadPrinter calls GetPrinterModel, which opens a second connection while this
                ' reader is still open on the first.
                Result = LoadPrinter(DataReader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed before its connection, and every object is released here
            ' whether the query succeeded or threw.
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            Connection.Close()
            Cmd.Dispose()
            Connection.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Reads one row of tblPrinterModels by id and maps it through LoadPrinterModel; an unknown id
    ''' returns Nothing rather than throwing. The id is an Integer, so its text in the query is only
    ''' digits and an optional minus sign.
    ''' </summary>
    Public Function GetPrinterModel(ByVal PrinterModelId As Integer) As BusinessEntities.PrinterModel
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim Result As BusinessEntities.PrinterModel = Nothing

        Connection.Open()
        Cmd.Connection = Connection
        Cmd.CommandText = " SELECT *  FROM tblPrinterModels  WHERE PrinterModelId  = " & PrinterModelId.ToString

        Try
            DataReader = Cmd.ExecuteReader
            If DataReader.Read() Then
                Result = LoadPrinterModel(DataReader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            Connection.Close()
            Cmd.Dispose()
            Connection.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Builds a Printer from the current row: the name comes from the Printer column through the
    ''' base class Cast, and the model comes from a separate GetPrinterModel lookup on
    ''' PrinterModelId. A DBNull PrinterModelId makes CInt throw.
    ''' </summary>
    Protected Function LoadPrinter(ByVal DataReader As IDataReader) As BusinessEntities.Printer
        Dim Result As BusinessEntities.Printer = New BusinessEntities.Printer
        Result.Name = CStr(Cast(DataReader("Printer"), TypeCode.String, False))
        Result.Model = GetPrinterModel(CInt(DataReader("PrinterModelId")))
        Return Result
    End Function

    ''' <summary>
    ''' Maps a tblPrinterModels row field by field through Cast. The row must carry PrinterModelId,
    ''' Name, StartSymbol, EndSymbol and QuantitySymbol, or the reader's indexer throws for the
    ''' first column it cannot find.
    ''' </summary>
    Protected Function LoadPrinterModel(ByVal DataReader As IDataReader) As BusinessEntities.PrinterModel
        Dim Result As BusinessEntities.PrinterModel = New BusinessEntities.PrinterModel
        Result.Id = CInt(Cast(DataReader("PrinterModelId"), TypeCode.Int32, False))
        Result.Name = CStr(Cast(DataReader("Name"), TypeCode.String, False))
        Result.StartSymbol = CStr(Cast(DataReader("StartSymbol"), TypeCode.String, False))
        Result.EndSymbol = CStr(Cast(DataReader("EndSymbol"), TypeCode.String, False))
        Result.QuantitySymbol = CStr(Cast(DataReader("QuantitySymbol"), TypeCode.String, False))
        Return Result
    End Function

    ''' <summary>
    ''' Returns the stored shipping-label script for a printer model and label type. ISNULL turns a
    ''' NULL script into an empty string, while no matching row makes ExecuteScalar return Nothing.
    ''' VB's = and &lt;&gt; with "" already treat those two results alike.
    ''' </summary>
    Public Function GetShippingLabelScriptTemplate(ByVal PrinterModelId As Integer, ByVal ShippingLabelTypeId As Integer) As String
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim Template As String = ""

        Connection.Open()
        Cmd.Connection = Connection
        Cmd.CommandText = " SELECT ISNULL(Script,'') FROM tblShippingLabelPrinterModelScripts  WHERE PrinterModelId = " & PrinterModelId.ToString & " AND ShippingLabelId = " & ShippingLabelTypeId.ToString
        Try
            Template = CStr(Cmd.ExecuteScalar)
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Cmd.Dispose()
        End Try
        Return Template
    End Function

    ''' <summary>
    ''' Same lookup as GetShippingLabelScriptTemplate against the special-order table; its second
    ''' argument filters SpecialOrderLabelId.
    ''' </summary>
    Public Function GetSpecialOrderLabelScriptTemplate(ByVal PrinterModelId As Integer, ByVal ShippingLabelTypeId As Integer) As String
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim Template As String = ""

        Connection.Open()
        Cmd.Connection = Connection
        Cmd.CommandText = " SELECT ISNULL(Script,'') FROM tblSpecialOrderLabelPrinterModelScripts  WHERE PrinterModelId = " & PrinterModelId.ToString & " AND SpecialOrderLabelId = " & ShippingLabelTypeId.ToString
        Try
            Template = CStr(Cmd.ExecuteScalar)
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Cmd.Dispose()
        End Try
        Return Template
    End Function

    ''' <summary>
    ''' Holds one printer model for the GetUPCText overload used by PrintUPCs. Id starts at -1 until
    ''' loaded. The symbol fields are Nothing when their column is NULL, and in the template path
    ''' Nothing concatenates as an empty string.
    ''' </summary>
    Public Class PrinterModels
        Public Id As Integer = -1
        Public Name As String
        Public StartSymbol As String
        Public EndSymbol As String
        Public QuantitySymbol As String
    End Class

    ''' <summary>
    ''' Loads a PrinterModels object by id without checking whether Read found a row, so an unknown
    ''' id throws on the first column read and the exception reaches the caller. NULL symbol columns
    ''' become Nothing, but Name is assigned straight from the reader, so a NULL Name fails the
    ''' conversion to String.
    ''' </summary>
    Public Overloads Function GetPrinterModels(ByVal PrinterModelId As Integer) As PrinterModels
        Dim SqlCode As String = ""
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim DataReader As SqlDataReader
        Dim PrinterModel As PrinterModels = New PrinterModels

        SqlCode = "SELECT * FROM tblPrinterModels "
        SqlCode = SqlCode & " WHERE PrinterModelId = " & PrinterModelId.ToString

        Cmd.Connection = Connection
        Cmd.Connection.Open()
        Cmd.CommandType = CommandType.Text
        Cmd.CommandText = SqlCode
        Try
            DataReader = Cmd.ExecuteReader
            DataReader.Read()
            PrinterModel.Id = DataReader("PrinterModelId")
            PrinterModel.Name = DataReader("Name")
            If DataReader("StartSymbol") Is DBNull.Value Then
                PrinterModel.StartSymbol = Nothing
            Else
                PrinterModel.StartSymbol = DataReader("StartSymbol")
            End If
            If DataReader("EndSymbol") Is DBNull.Value Then
                PrinterModel.EndSymbol = Nothing
            Else
                PrinterModel.EndSymbol = DataReader("EndSymbol")
            End If
            If DataReader("QuantitySymbol") Is DBNull.Value Then
                PrinterModel.QuantitySymbol = Nothing
            Else
                PrinterModel.QuantitySymbol = DataReader("QuantitySymbol")
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' DataReader is still Nothing here only when ExecuteReader itself threw.
            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed Then DataReader.Close()
            End If
            Connection.Close()
            Connection.Dispose()
            Cmd.Dispose()
        End Try
        Return PrinterModel
    End Function

    ''' <summary>
    ''' Prints the UPC labels for one production work order line on the named printer and returns
    ''' what the last print call reported. A plain product prints one job. A combo product prints
    ''' one job per entry in UPCProducts, and only the final entry's outcome is returned. An empty
    ''' UPCProducts list returns False, the Boolean default.
    ''' </summary>
    Public Function PrintUPCs(ByVal PrinterModel As PrinterModels, ByVal PrinterName As String, ByVal UPCType As Integer, _
                              ByVal Slot As String, _
                              ByVal ProductionWorkOrderLine As BusinessEntities.ProductionWorkOrderLine) As Boolean
        Dim UPCText As String
        Dim Quantity As Integer
        Dim ProductName As String
        Dim UPC As String = ""
        Dim RetailPrice, PullDat, UPCComments As String
        Dim PullDate2 As String = ""
        Dim ProductId As Integer
        ' The pull-date setting is looked up once per call through the sale order's customer id,
        ' and the same value governs every label printed below. If any object along this chain is
        ' Nothing, the call throws before anything prints.
        Dim ob As Object = New DBManagerProduction(ConnString).UsePullDateCoded(New DBManagerSales(ConnString).GetThinSaleOrder(ProductionWorkOrderLine.SaleOrderLine.OrderId).Customer.Id)

        Dim lstUpc As String
        ' The comments always come from the box, even on the combo path, where the other fields
        ' come from each entry's label.
        UPCComments = ProductionWorkOrderLine.SaleOrderLine.UPCBox.Comments.Trim
        UPC = ProductionWorkOrderLine.SaleOrderLine.UPCBox.Number.Trim
        PullDat = ProductionWorkOrderLine.SaleOrderLine.UPCBox.PullDate.Trim
        RetailPrice = ProductionWorkOrderLine.SaleOrderLine.UPCBox.RetailPrice.Trim
        ProductId = ProductionWorkOrderLine.SaleOrderLine.Product.Id
        If ProductionWorkOrderLine.SaleOrderLine.Product.IsCombo = False Then
            ' The label count is boxes times units per box. For example, 10 boxes with Pack 12
            ' give 120, and the fixed layouts that halve the count then send Q0060.
            Quantity = ProductionWorkOrderLine.BoxesToProduce * ProductionWorkOrderLine.SaleOrderLine.Pack
            ProductName = ProductionWorkOrderLine.SaleOrderLine.UPCBox.Name.Trim
            ' Only a value of exactly "-" is blanked; any other text, including text with hyphens
            ' inside it, passes through. The box name is never blanked this way.
            If UPC = "-" Then
                UPC = ""
            End If

            If RetailPrice = "-" Then
                RetailPrice = ""
            End If


            If PullDat = "-" Then
                PullDat = ""
            End If


            ' When the customer's group has PullDateCoded 1, a pull date of exactly two characters is
            ' split into one character per placeholder: "AB" gives <PullDate> "A" and <PullDate2>
            ' "B". Any other length blanks both.
            If Not ob Is Nothing AndAlso Not ob Is DBNull.Value AndAlso CType(ob, Integer) = 1 Then
                lstUpc = PullDat
                If Not lstUpc.Trim.Length <> 2 Then
                    PullDat = lstUpc.Substring(0, 1)
                    PullDate2 = lstUpc.Substring(1, 1)
                Else
                    PullDat = ""
                    PullDate2 = ""
                End If
            End If

            ' PullDate2 stays empty unless the two-character split ran, so a script using
            ' <PullDate2> prints nothing for it otherwise.
            UPCText = GetUPCText(PrinterModel, UPCType, ProductName, UPC, RetailPrice, PullDat, Slot, UPCComments, Quantity, PullDate2)
            PrintUPCs = False
            ' An empty UPCText means there was neither a script nor a built-in layout for UPCType,
            ' so nothing is sent and False is returned.
            If UPCText <> "" Then
                ' PrintLabels returns False when the printer cannot be opened, so a wrong
                ' PrinterName surfaces here as False rather than as an exception.
                PrintUPCs = PrintLabels(PrinterName, UPCText)
            End If
        Else
            'We must check the UPC Products
            Dim ProductSpecification As JalriNo.Products.BusinessEntities.ProductSpecification
            Dim ThinProduct1 As JalriNo.Products.BusinessEntities.ThinProduct
            Dim Product1 As JalriNo.Products.BusinessEntities.Product
            Dim X As Integer
            ThinProduct1 = New JalriNo.Products.BusinessEntities.ThinProduct
            Product1 = New JalriNo.Products.BusinessEntities.Product

            ' The first entry's label name overwrites this box name, so it survives only when the
            ' list is empty.
            ProductName = ProductionWorkOrderLine.SaleOrderLine.UPCBox.Name.Trim

            X = 0
            ' Each entry prints its own job with its label's name, number, pull date and price as
            ' stored, without the trimming and "-" blanking of the plain path.
            For Each ProductSpecification In ProductionWorkOrderLine.SaleOrderLine.UPCProducts
                ProductName = ProductSpecification.UPCLabel.Name
                UPC = ProductSpecification.UPCLabel.Number
                PullDat = ProductSpecification.UPCLabel.PullDate
                RetailPrice = ProductSpecification.UPCLabel.RetailPrice
                ' The count for each entry is boxes times that entry's per-box quantity; for
                ' example, 10 boxes of an entry with Quantity 3 give 30.
                Quantity = ProductionWorkOrderLine.BoxesToProduce * ProductSpecification.Product.Quantity


                ' The test reads the customer's group setting, while the text that is split comes
                ' from each entry's label.
                If Not ob Is Nothing AndAlso Not ob Is DBNull.Value AndAlso CType(ob, Integer) = 1 Then

                    lstUpc = PullDat

                    If Not lstUpc.Trim.Length <> 2 Then
                        PullDat = lstUpc.Substring(0, 1)
                        PullDate2 = lstUpc.Substring(1, 1)
                    Else
                        PullDat = ""
                        PullDate2 = ""
                    End If

                End If

                UPCText = GetUPCText(PrinterModel, UPCType, ProductName, UPC, RetailPrice, PullDat, Slot, UPCComments, Quantity, PullDate2)
                PrintUPCs = False
                If UPCText <> "" Then
                    PrintUPCs = PrintLabels(PrinterName, UPCText)
                End If

                X = X + 1
            Next

        End If
    End Function

    ''' <summary>
    ''' Fetches the stored script for a printer model and UPC label type. ISNULL turns a NULL script
    ''' into "", while no matching row leaves Template as Nothing. GetUPCText treats both as having
    ''' no script, because VB's &lt;&gt; compares Nothing equal to "".
    ''' </summary>
    Public Function GetUPCLabelTemplate(ByVal PrinterModelId As Integer, ByVal UPCLabelId As Integer) As String
        Dim SqlCode As String = ""
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim Template As String = ""

        SqlCode = "SELECT ISNULL(Script,'') FROM tblUPCLabelPrinterModelScripts "
        SqlCode = SqlCode & " WHERE PrinterModelId = " & PrinterModelId.ToString & " AND UPCLabelId = " & UPCLabelId.ToString
        Cmd.Connection = Connection
        Cmd.Connection.Open()
        Try
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlCode
            Template = Cmd.ExecuteScalar
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Cmd.Dispose()
        End Try
        Return Template
    End Function

    ''' <summary>
    ''' Produces the printer command text for one UPC label job. When GetUPCLabelTemplate returns a
    ''' script, its placeholders are filled and the result is wrapped in the model's start, quantity
    ''' and end symbols. Otherwise a built-in layout is chosen by UPCTypeId, covering 0 to 8 and 10.
    ''' An unmatched type with no script returns an empty result, which PrintUPCs treats as nothing
    ''' to print.
    ''' </summary>
    Public Function GetUPCText(ByVal PrinterModel As PrinterModels, ByVal UPCTypeId As Integer, _
                                ByVal Name As String, ByVal UPC As String, ByVal RetailPrice As String, _
                                ByVal PullDate As String, ByVal Slot As String, ByVal UPCComments As String, _
                                ByVal Quantity As Integer, ByVal PullDate2 As String) As String
        Dim Template, UPCSourceText As String
        Dim SpecialText() As String
        Dim IndexQuantity As Integer
        Dim Name2 As String
        Dim indice As Integer

        Try
            ' AppSettings returns Nothing for a key that is not configured, without throwing, so
            ' UPCComments can end up Nothing. The Catch only covers an error while reading the
            ' configuration.
            UPCSourceText = System.Configuration.ConfigurationSettings.AppSettings("UpcProductSourceText")
        Catch ex As Exception
            UPCSourceText = ""
        End Try


        ' Stored comments win; only a null or empty value takes the configured default text.
        If String.IsNullOrEmpty(UPCComments) = True Then
            UPCComments = UPCSourceText
        End If


        ' The script lookup runs on every call, so a database round trip happens even when a
        ' built-in layout ends up being used.
        Template = GetUPCLabelTemplate(PrinterModel.Id, UPCTypeId)
        Name2 = ""
        ' A name such as "Apples;Pears" splits into Name "Apples" and Name2 "Pears". Any third
        ' part is dropped, and "Apples;" gives an empty Name2. Name2 reaches a label only through
        ' <Product2> in a stored script.
        If Not String.IsNullOrEmpty(Name) Then
            'Check whether the name has two labels separated with ";"
            If Name.IndexOf(";") <> -1 Then
                SpecialText = Name.Split(";")
                Name = SpecialText(0).Trim
                Name2 = SpecialText(1).Trim
            End If
        Else
            Name = ""
            Name2 = ""
        End If
        ' VB's <> treats Nothing as "", so a script lookup that found no row also takes the
        ' built-in layout path.
        If Template <> "" Then
            'Create the UPCText
            Template = Template.Replace("<PullDate>", PullDate)
            Template = Template.Replace("<PullDate2>", PullDate2)
            Template = Template.Replace("<Product>", Name)
            Template = Template.Replace("<Product2>", Name2)
            Template = Template.Replace("<Slot>", Slot)
            Template = Template.Replace("<RetailPrice>", RetailPrice)
            Template = Template.Replace("<UpcComment>", UPCComments)
            Template = Template.Replace("<UPC>", UPC) 'Replacement of the <UPC> here is just for testing
            ' The template path sends the full Quantity, not half. With StartSymbol "S",
            ' QuantitySymbol "Q", EndSymbol "E" and Quantity 12, the text is "S", then the filled
            ' template, then "Q12E". Nothing symbols add no text.
            GetUPCText = PrinterModel.StartSymbol & Template & PrinterModel.QuantitySymbol & Quantity.ToString & PrinterModel.EndSymbol
            Return GetUPCText
        Else
            ' Template is "" or Nothing here, and it stays the result when UPCTypeId matches no
            ' branch below.
            GetUPCText = Template
            ' Hyphens in the data are held aside from the dash removal below and restored at the end.
            UPCComments = UPCComments?.Replace("-"c, ChrW(3))
            PullDate = PullDate?.Replace("-"c, ChrW(3))
            RetailPrice = RetailPrice?.Replace("-"c, ChrW(3))
            Name = Name?.Replace("-"c, ChrW(3))
            ' Each layout row is a fixed prefix followed directly by the field text and vbCr. Most
            ' layouts write each field twice, on two rows with different prefixes.
            If UPCTypeId = 0 Then
                '1x4 UPC
                GetUPCText = Chr(2) & "Kf0040"
                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                ' Left keeps at most the first 11 characters of UPC; a shorter UPC is used whole.
                GetUPCText = GetUPCText & "1B3303600250240" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1B3303600250022" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1911S000075023500270024" & Name & vbCr
                GetUPCText = GetUPCText & "1911S000075002000270024" & Name & vbCr
                GetUPCText = GetUPCText & "1911S000010029900200025" & vbCr
                GetUPCText = GetUPCText & "1911S000010008600200025" & vbCr
                GetUPCText = GetUPCText & "1911S000010023500300035" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "1911S000010002000300035" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "1911S000000026400200020" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000000005000200020" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000010035500200020" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911S000010013800200020" & PullDate & vbCr
                ' Odd counts round the half up: for Quantity 7, 7/2 = 3.5 is greater than Int(3.5)
                ' = 3, so 7 \ 2 + 1 = 4 and the row reads "Q0004". An even count takes the plain
                ' half, so 8 also gives "Q0004". The "#0000" format pads to at least four digits.
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    GetUPCText = GetUPCText & "Q" & Format(IndexQuantity, "#0000") & vbCr
                Else
                    GetUPCText = GetUPCText & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                GetUPCText = GetUPCText & "E"
            ElseIf UPCTypeId = 1 Then
                '1x4 UPC
                GetUPCText = Chr(2) & "Kf0040"
                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                ' UPC is not held aside like the other fields, so a hyphen inside it is removed by
                ' the hyphen stripping that ends this layout.
                GetUPCText = GetUPCText & "1B22-0550-0310-015" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1B22-0550-0310-230" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1911S000-0010-0150-0200-020" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000-0010-2300-0200-020" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000-0120-0150-0230-023" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911S000-0120-2300-0230-023" & PullDate & vbCr
                GetUPCText = GetUPCText & "4911S000-0350-1800-0430-041" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "4911S000-0350-3950-0430-041" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "1911S000-1000-0150-0250-023" & Name & vbCr
                GetUPCText = GetUPCText & "1911S000-1000-2300-0250-023" & Name & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    GetUPCText = GetUPCText & "Q" & Format(IndexQuantity, "#0000") & vbCr
                Else
                    GetUPCText = GetUPCText & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                GetUPCText = GetUPCText & "E"
                ' The hyphens in the layout strings only separate the numbers, and they are
                ' stripped here. Hyphens inside the name, comments, price or pull date are held
                ' aside before the layouts and restored at the end, so a price "12-99" prints as
                ' "12-99". Every Kf0040 layout except type 0 ends this way.
                GetUPCText = GetUPCText.Replace("-", "")
            ElseIf UPCTypeId = 4 Then
                '1x4 UPC
                GetUPCText = Chr(2) & "Kf0040"
                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                GetUPCText = GetUPCText & "1B22-0370-0310-075" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1B22-0370-0310-290" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1911S000-0150-0850-0210-021" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000-0150-3000-0210-021" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000-0800-1350-0260-022" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911S000-0800-3500-0260-022" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911S000-0800-0850-0260-022" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "1911S000-0800-3000-0260-022" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "1911S000-0950-0850-0300-023" & Name & vbCr
                GetUPCText = GetUPCText & "1911S000-0950-3000-0300-023" & Name & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    GetUPCText = GetUPCText & "Q" & Format(IndexQuantity, "#0000") & vbCr
                Else
                    GetUPCText = GetUPCText & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                GetUPCText = GetUPCText & "E"
                GetUPCText = GetUPCText.Replace("-", "")
            ElseIf UPCTypeId = 3 Then
                '2X2
                'Caracter ' no permitido en las etiquetas. Se reemplaza por ʺ
                GetUPCText = "<[Cl'0396:1020:0364']>" & vbCr
                GetUPCText = GetUPCText & "<[Cc]>" & vbCr
                GetUPCText = GetUPCText & "<[Fa'0000:0000''1020:0364''A' ]>" & vbCr
                GetUPCText = GetUPCText & "<[Fb'0160:0065''00''0''K:3:1''0150''02''''005' ]>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0160:0050''01''00''B:B''0020:0030']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0480:0220''02''33''B:B''0040:0070']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0140:0345''03''00''B:B''0020:0028']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0140:0310''04''00''B:B''0020:0028']>" & vbCr
                GetUPCText = GetUPCText & "<[Fb'0695:0065''06''0''K:3:1''0150''02''''005' ]>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0695:0050''07''00''B:B''0020:0030']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'1015:0220''08''33''B:B''0040:0070']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0675:0345''09''00''B:B''0020:0028']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0675:0310''10''00''B:B''0020:0028']>" & vbCr
                ' UPC is not held aside here, so an apostrophe in it turns into ʺ like the
                ' delimiters do.
                Name = Name?.Replace("'"c, ChrW(1))
                RetailPrice = RetailPrice?.Replace("'"c, ChrW(1))
                UPCComments = UPCComments?.Replace("'"c, ChrW(1))
                PullDate = PullDate?.Replace("'"c, ChrW(1))
                GetUPCText = GetUPCText & "<[Db'00''" & Left(UPC, 11) & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'01''" & Name & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'02''" & RetailPrice & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'03''" & UPCComments & "']>" & vbCr
                ' Removes the case-sensitive text "Display Until" before the fixed upper-case
                ' prefix is added. So "Display Until X" prints as "DISPLAY UNTIL  X" with two
                ' spaces, while "display until X" keeps its own words after the prefix.
                GetUPCText = GetUPCText & "<[Ds'04''DISPLAY UNTIL " & PullDate.Replace("Display Until", "") & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Db'06''" & Left(UPC, 11) & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'07''" & Name & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'08''" & RetailPrice & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'09''" & UPCComments & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'10''DISPLAY UNTIL " & PullDate.Replace("Display Until", "") & "']>" & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    ' The print count uses the same round-up halving, written inside the Pi
                    ' command instead of a Q row.
                    GetUPCText = GetUPCText & "<[Pi'" & Format(IndexQuantity, "#0000") & "''000''2:C:6:2:0''0']>" & vbCr

                Else
                    GetUPCText = GetUPCText & "<[Pi'" & Format(CInt(Quantity / 2), "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                End If
                ' This runs after the values are inserted. Every ' written as a delimiter in the
                ' commands above becomes ʺ; an apostrophe in the name, comments, price or pull
                ' date is held aside and restored. A change to these commands must allow for that.
                GetUPCText = GetUPCText.Replace("'", "ʺ")
                GetUPCText = GetUPCText.Replace(ChrW(1), "'"c)
            ElseIf UPCTypeId = 2 Then
                ' Type 2 repeats type 3 with other field positions and prints the pull date as
                ' given, without the DISPLAY UNTIL prefix.
                GetUPCText = "<[Cl'0396:1020:0364']>" & vbCr
                GetUPCText = GetUPCText & "<[Cc]>" & vbCr
                GetUPCText = GetUPCText & "<[Fa'0000:0000''1020:0364''A' ]>" & vbCr
                GetUPCText = GetUPCText & "<[Fb'0100:0065''00''0''K:3:1''0150''02''''005' ]>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0100:0050''01''00''B:B''0020:0030']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0460:0250''02''33''B:B''0040:0070']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0025:0280''03''00''B:B''0020:0028']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0175:0330''04''00''B:B''0020:0028']>" & vbCr
                GetUPCText = GetUPCText & "<[Fb'0635:0065''06''0''K:3:1''0150''02''''005' ]>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0635:0050''07''00''B:B''0020:0030']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0995:0250''08''33''B:B''0040:0070']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0560:0280''09''00''B:B''0020:0028']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0710:0330''10''00''B:B''0020:0028']>" & vbCr
                Name = Name?.Replace("'"c, ChrW(1))
                RetailPrice = RetailPrice?.Replace("'"c, ChrW(1))
                UPCComments = UPCComments?.Replace("'"c, ChrW(1))
                PullDate = PullDate?.Replace("'"c, ChrW(1))
                GetUPCText = GetUPCText & "<[Db'00''" & Left(UPC, 11) & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'01''" & Name & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'02''" & RetailPrice & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'03''" & UPCComments & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'04''" & PullDate & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Db'06''" & Left(UPC, 11) & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'07''" & Name & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'08''" & RetailPrice & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'09''" & UPCComments & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'10''" & PullDate & "']>" & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    GetUPCText = GetUPCText & "<[Pi'" & Format(IndexQuantity, "#0000") & "''000''2:C:6:2:0''0']>" & vbCr

                Else
                    GetUPCText = GetUPCText & "<[Pi'" & Format(CInt(Quantity / 2), "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                End If
                GetUPCText = GetUPCText.Replace("'", "ʺ")
                GetUPCText = GetUPCText.Replace(ChrW(1), "'"c)
            ElseIf UPCTypeId = 5 Then
                '1x4 UPC
                GetUPCText = Chr(2) & "Kf0040"
                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                ' Type 5 writes each field once and sends the full Quantity unhalved; for example,
                ' 120 gives "Q0120".
                GetUPCText = GetUPCText & "1B22-0550-0350-175" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1911S000-1170-1950-0450-050" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "1911S000-1020-1780-0280-030" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911S000-0220-1800-0200-020" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000-0080-1850-0260-026" & Name & vbCr
                GetUPCText = GetUPCText & "Q" & Format(Quantity, "#0000") & vbCr
                GetUPCText = GetUPCText & "E"
                GetUPCText = GetUPCText.Replace("-", "")
            ElseIf UPCTypeId = 7 Then
                '1x4 UPC
                GetUPCText = Chr(2) & "Kf0040"
                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                ' Type 7 prints only the UPC, name and pull date; type 10 below adds the comments
                ' but no price.
                GetUPCText = GetUPCText & "1B22-0400-0420-290" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1B22-0400-0420-077" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1911A10-0160-0227" & Name & vbCr
                GetUPCText = GetUPCText & "1911A10-0160-0014" & Name & vbCr
                ' This fixed text belongs to the layout; nothing removes "Display Until" from
                ' PullDate here, so a pull date that already contains it prints it again beside
                ' this row. Hyphen stripping leaves the space inside the text intact.
                GetUPCText = GetUPCText & "1911001-0045-0227-Display Until" & vbCr
                GetUPCText = GetUPCText & "1911001-0045-0014-Display Until" & vbCr
                GetUPCText = GetUPCText & "1911A08-0032-0230" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911A08-0032-0018" & PullDate & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    GetUPCText = GetUPCText & "Q" & Format(IndexQuantity, "#0000") & vbCr
                Else
                    GetUPCText = GetUPCText & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                GetUPCText = GetUPCText & "E"
                GetUPCText = GetUPCText.Replace("-", "")
            ElseIf UPCTypeId = 10 Then
                '1x4 UPC
                GetUPCText = Chr(2) & "Kf0040"
                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                GetUPCText = GetUPCText & "1B22-0400-0280-260" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1B22-0400-0280-047" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1911A08-0095-0257" & Name & vbCr
                GetUPCText = GetUPCText & "1911A08-0095-0044" & Name & vbCr
                GetUPCText = GetUPCText & "1911001-0015-0257" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911001-0015-0044" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911A08-0078-0300" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911A08-0078-0088" & PullDate & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    GetUPCText = GetUPCText & "Q" & Format(IndexQuantity, "#0000") & vbCr
                Else
                    GetUPCText = GetUPCText & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                GetUPCText = GetUPCText & "E"
                GetUPCText = GetUPCText.Replace("-", "")
            ElseIf UPCTypeId = 6 Then
                '1x4 UPC
                GetUPCText = Chr(2) & "Kf0040"
                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                ' Type 6 shares type 1's barcode and price rows, but places the name, comments and
                ' pull date on different rows.
                GetUPCText = GetUPCText & "1B22-0550-0310-015" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1B22-0550-0310-230" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1911S000-0010-0150-0230-024" & Name & vbCr
                GetUPCText = GetUPCText & "1911S000-0010-2300-0230-024" & Name & vbCr
                GetUPCText = GetUPCText & "1911S000-0120-0150-0200-020" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000-0120-2300-0200-020" & UPCComments & vbCr
                GetUPCText = GetUPCText & "4911S000-0350-1800-0430-041" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "4911S000-0350-3950-0430-041" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "1911S000-1000-0150-0270-025" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911S000-1000-2300-0270-025" & PullDate & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    GetUPCText = GetUPCText & "Q" & Format(IndexQuantity, "#0000") & vbCr
                Else
                    GetUPCText = GetUPCText & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                GetUPCText = GetUPCText & "E"
                GetUPCText = GetUPCText.Replace("-", "")
            ElseIf UPCTypeId = 8 Then
                ' Type 8 writes each field once, sends the full Quantity, and spreads both the
                ' pull date and a long name over two rows each.
                Dim Lines() As String
                Dim Substr1, Substr2 As String
                '3x8 UPC
                GetUPCText = Chr(2) & "Kf0040"

                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                GetUPCText = GetUPCText & "2B33-0550-1840-265" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "2911S000-1350-3350-0200-020" & UPCComments & vbCr

                Try
                    ' The pull date is split at ":" into two rows, so "Best By: AB" gives "Best
                    ' By:" and "AB". Without a colon, the second GetValue throws after the first
                    ' row is already written, so only that row appears. A Nothing pull date throws
                    ' before either row. The empty Catch drops these errors and the label
                    ' continues.
                    GetUPCText = GetUPCText & "1911S000-1320-0500-0270-025" & CStr(PullDate.Split(":").GetValue(0)).Trim & ":" & vbCr
                    GetUPCText = GetUPCText & "1911S000-1150-0450-0270-025" & CStr(PullDate.Split(":").GetValue(1)).Trim & vbCr
                Catch ex As Exception

                End Try


                Lines = Name.Split(" ")
                ' A name under 14 characters prints on one row, a longer single word is cut to 14
                ' characters, and a longer multi-word name wraps over two rows.
                If Name.Length < 14 Then

                    GetUPCText = GetUPCText & "1911S000-1540-1700-0290-026" & Name & vbCr
                Else
                    If Lines.Length = 1 Then

                        GetUPCText = GetUPCText & "1911S000-1540-1700-0290-026" & Left(Name, 14) & vbCr
                    Else
                        Substr1 = ""
                        Substr2 = ""
                        Dim WasSecondLineAssigned As Boolean = False
                        'Code to split string intwo seprate strings with one side has no more than 14 characters and the second side contains the last characters of the original string
                        For indice = 0 To Lines.Length - 1
                            If Not WasSecondLineAssigned Then
                                ' Once line two has started, a later short word that would still
                                ' fit on line one is not moved back. If the first word alone is 14
                                ' characters or longer, it is cut to 14 on line one. Double spaces
                                ' in Name produce empty words, and each one adds a space.
                                If (Substr1 + Lines(indice).Trim).Length < 14 OrElse Substr1.Trim = "" Then
                                    Substr1 += Lines(indice).Trim + " "
                                Else
                                    WasSecondLineAssigned = True
                                    Substr2 += Lines(indice).Trim + " "
                                End If
                            Else
                                If WasSecondLineAssigned Then
                                    Substr2 += Lines(indice).Trim + " "
                                End If
                            End If
                        Next
                        GetUPCText = GetUPCText & "1911S000-1540-1700-0290-026" & Left(Substr1.Trim, 14) & vbCr
                        ' Line two is cut to 14 characters before trimming, so its trailing space
                        ' counts toward the 14.
                        GetUPCText = GetUPCText & "1911S000-1400-1700-0290-026" & Left(Substr2, 14).Trim & vbCr
                    End If
                End If
                GetUPCText = GetUPCText & "1911S000-0950-1700-0900-060" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "Q" & Format(Quantity, "#0000") & vbCr
                GetUPCText = GetUPCText & "E"
                GetUPCText = GetUPCText.Replace("-", "")
            End If
            ' Turns the held-aside ChrW(3) back into hyphens in every branch. The null-conditional
            ' lets an unmatched type's Nothing result pass through without throwing.
            GetUPCText = GetUPCText?.Replace(ChrW(3), "-"c)
        End If
    End Function

    ''' <summary>
    ''' Instance twin of Print, with the same spooler sequence and the same result rules; PrintUPCs
    ''' sends each label job through it.
    ''' </summary>
    Public Function PrintLabels(ByVal PrinterName As String, ByVal Text As String) As Boolean
        Dim lhPrinter As IntPtr, lResult, lReturn, lpcWritten As Integer
        Dim MyDocInfo As DOC_INFO_1

        Try
            lReturn = OpenPrinter(PrinterName, lhPrinter, 0)
            If lReturn = 0 Then
                Return False
            End If
            With MyDocInfo
                .pDocName = "MyDoc"
                .pOutputFile = Nothing
                .pDatatype = Nothing
            End With
            lResult = StartDocPrinter(lhPrinter, 1, MyDocInfo)
            StartPagePrinter(lhPrinter)
            WritePrinter(lhPrinter, Text, Len(Text), lpcWritten)
            EndPagePrinter(lhPrinter)
            EndDocPrinter(lhPrinter)
            ClosePrinter(lhPrinter)

            Return True
        Catch
            Return False
        End Try

    End Function

#Region "Methods to print images(Images of UPCs)"

    Public Class PrintSettings
        Public IsAzureEnvironment As Boolean = False
        Public PrintingMode As Int16 = 0
    End Class


#End Region

    ''' <summary>
    ''' Same shape as PrinterModels; it is the model type taken by the GetUPCText overload that
    ''' knows the extra placeholders.
    ''' </summary>
    Public Class PrinterModelInfo
        Public Id As Integer = -1
        Public Name As String
        Public StartSymbol As String
        Public EndSymbol As String
        Public QuantitySymbol As String
    End Class


    ''' <summary>
    ''' Same query and mapping as GetPrinterModels, returning a PrinterModelInfo. It likewise
    ''' expects the id to exist and throws on the first column read otherwise.
    ''' </summary>
    Public Overloads Function GetPrinterModelInfo(ByVal PrinterModelId As Integer) As PrinterModelInfo
        Dim SqlCode As String = ""
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim DataReader As SqlDataReader
        Dim PrinterModel As PrinterModelInfo = New PrinterModelInfo

        SqlCode = "SELECT * FROM tblPrinterModels "
        SqlCode = SqlCode & " WHERE PrinterModelId = " & PrinterModelId.ToString

        Cmd.Connection = Connection
        Cmd.Connection.Open()
        Cmd.CommandType = CommandType.Text
        Cmd.CommandText = SqlCode
        Try
            DataReader = Cmd.ExecuteReader
            DataReader.Read()
            PrinterModel.Id = DataReader("PrinterModelId")
            PrinterModel.Name = DataReader("Name")
            If DataReader("StartSymbol") Is DBNull.Value Then
                PrinterModel.StartSymbol = Nothing
            Else
                PrinterModel.StartSymbol = DataReader("StartSymbol")
            End If
            If DataReader("EndSymbol") Is DBNull.Value Then
                PrinterModel.EndSymbol = Nothing
            Else
                PrinterModel.EndSymbol = DataReader("EndSymbol")
            End If
            If DataReader("QuantitySymbol") Is DBNull.Value Then
                PrinterModel.QuantitySymbol = Nothing
            Else
                PrinterModel.QuantitySymbol = DataReader("QuantitySymbol")
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed Then DataReader.Close()
            End If
            Connection.Close()
            Connection.Dispose()
            Cmd.Dispose()
        End Try
        Return PrinterModel
    End Function

    ''' <summary>
    ''' Overload of GetUPCText for PrinterModelInfo that fills four more placeholders in stored
    ''' scripts. Its built-in layouts match the other overload and ignore the new arguments.
    ''' CodeCustomer and Codeharvest are trimmed on every path, so Nothing in either throws after
    ''' the template lookup. AdditionalText and PullDateTitle are trimmed only when a script exists.
    ''' </summary>
    Public Function GetUPCText(ByVal PrinterModel As PrinterModelInfo, ByVal UPCTypeId As Integer, _
                                ByVal Name As String, ByVal UPC As String, ByVal RetailPrice As String, _
                                ByVal PullDate As String, ByVal Slot As String, ByVal UPCComments As String, _
                                ByVal Quantity As Integer, ByVal PullDate2 As String, _
                                Optional ByVal CodeCustomer As String = "", _
                                Optional ByVal Codeharvest As String = "", _
                                Optional ByVal PullDateTitle As String = "", _
                                Optional ByVal AdditionalText As String = "") As String
        Dim Template, UPCSourceText As String
        Dim SpecialText() As String
        Dim IndexQuantity As Integer
        Dim Name2 As String
        Dim indice As Integer
        Dim CustomerCompanyCode As Object

        Try
            UPCSourceText = System.Configuration.ConfigurationSettings.AppSettings("UpcProductSourceText")
        Catch ex As Exception
            UPCSourceText = ""
        End Try


        If String.IsNullOrEmpty(UPCComments) = True Then
            UPCComments = UPCSourceText
        End If


        Template = GetUPCLabelTemplate(PrinterModel.Id, UPCTypeId)
        Name2 = ""
        If Not String.IsNullOrEmpty(Name) Then
            'Check whether the name has two labels separated with ";"
            If Name.IndexOf(";") <> -1 Then
                SpecialText = Name.Split(";")
                Name = SpecialText(0).Trim
                Name2 = SpecialText(1).Trim
            End If
        Else
            Name = ""
            Name2 = ""
        End If


        ' CodeCustomer "C1" with Codeharvest "H2" gives "C1 / H2"; with both empty the token
        ' becomes " / ".
        CustomerCompanyCode = CodeCustomer.Trim + " / " + Codeharvest.Trim

        ' Same choice as the other overload: a Nothing or empty script falls through to the
        ' built-in layouts.
        If Template <> "" Then
            'Create the UPCText
            Template = Template.Replace("<PullDate>", PullDate)
            Template = Template.Replace("<PullDate2>", PullDate2)
            Template = Template.Replace("<Product>", Name)
            Template = Template.Replace("<Product2>", Name2)
            Template = Template.Replace("<Slot>", Slot)
            Template = Template.Replace("<RetailPrice>", RetailPrice)
            Template = Template.Replace("<UpcComment>", UPCComments)
            Template = Template.Replace("<UPC>", UPC) 'Replacement of the <UPC> here is just for testing

            'Code for new placeholders
            Template = Template.Replace("<Customer/CompanyCode>", CStr(CustomerCompanyCode))
            Template = Template.Replace("<Customer>", CodeCustomer.Trim)
            Template = Template.Replace("<CompanyCode>", Codeharvest.Trim)
            Template = Template.Replace("<AdditionalText>", AdditionalText.Trim)
            Template = Template.Replace("<PullDateTitle>", PullDateTitle.Trim)
            'End code of new placeholders

            GetUPCText = PrinterModel.StartSymbol & Template & PrinterModel.QuantitySymbol & Quantity.ToString & PrinterModel.EndSymbol
            ' The template path again sends Quantity whole, between QuantitySymbol and EndSymbol.
            Return GetUPCText
        Else
            GetUPCText = Template
            ' Hyphens in the data are held aside from the dash removal below and restored at the end.
            UPCComments = UPCComments?.Replace("-"c, ChrW(3))
            PullDate = PullDate?.Replace("-"c, ChrW(3))
            RetailPrice = RetailPrice?.Replace("-"c, ChrW(3))
            Name = Name?.Replace("-"c, ChrW(3))
            ' From here on the layouts match the other GetUPCText overload row for row, so a
            ' change to a layout normally has to be made in both places.
            If UPCTypeId = 0 Then
                '1x4 UPC
                GetUPCText = Chr(2) & "Kf0040"
                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                GetUPCText = GetUPCText & "1B3303600250240" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1B3303600250022" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1911S000075023500270024" & Name & vbCr
                GetUPCText = GetUPCText & "1911S000075002000270024" & Name & vbCr
                GetUPCText = GetUPCText & "1911S000010029900200025" & vbCr
                GetUPCText = GetUPCText & "1911S000010008600200025" & vbCr
                GetUPCText = GetUPCText & "1911S000010023500300035" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "1911S000010002000300035" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "1911S000000026400200020" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000000005000200020" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000010035500200020" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911S000010013800200020" & PullDate & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    GetUPCText = GetUPCText & "Q" & Format(IndexQuantity, "#0000") & vbCr
                Else
                    GetUPCText = GetUPCText & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                GetUPCText = GetUPCText & "E"
            ElseIf UPCTypeId = 1 Then
                '1x4 UPC
                GetUPCText = Chr(2) & "Kf0040"
                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                GetUPCText = GetUPCText & "1B22-0550-0310-015" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1B22-0550-0310-230" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1911S000-0010-0150-0200-020" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000-0010-2300-0200-020" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000-0120-0150-0230-023" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911S000-0120-2300-0230-023" & PullDate & vbCr
                GetUPCText = GetUPCText & "4911S000-0350-1800-0430-041" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "4911S000-0350-3950-0430-041" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "1911S000-1000-0150-0250-023" & Name & vbCr
                GetUPCText = GetUPCText & "1911S000-1000-2300-0250-023" & Name & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    GetUPCText = GetUPCText & "Q" & Format(IndexQuantity, "#0000") & vbCr
                Else
                    GetUPCText = GetUPCText & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                GetUPCText = GetUPCText & "E"
                GetUPCText = GetUPCText.Replace("-", "")
            ElseIf UPCTypeId = 4 Then
                '1x4 UPC
                GetUPCText = Chr(2) & "Kf0040"
                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                GetUPCText = GetUPCText & "1B22-0370-0310-075" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1B22-0370-0310-290" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1911S000-0150-0850-0210-021" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000-0150-3000-0210-021" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000-0800-1350-0260-022" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911S000-0800-3500-0260-022" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911S000-0800-0850-0260-022" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "1911S000-0800-3000-0260-022" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "1911S000-0950-0850-0300-023" & Name & vbCr
                GetUPCText = GetUPCText & "1911S000-0950-3000-0300-023" & Name & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    GetUPCText = GetUPCText & "Q" & Format(IndexQuantity, "#0000") & vbCr
                Else
                    GetUPCText = GetUPCText & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                GetUPCText = GetUPCText & "E"
                GetUPCText = GetUPCText.Replace("-", "")
            ElseIf UPCTypeId = 3 Then
                '2X2
                'Caracter ' no permitido en las etiquetas. Se reemplaza por ʺ
                GetUPCText = "<[Cl'0396:1020:0364']>" & vbCr
                GetUPCText = GetUPCText & "<[Cc]>" & vbCr
                GetUPCText = GetUPCText & "<[Fa'0000:0000''1020:0364''A' ]>" & vbCr
                GetUPCText = GetUPCText & "<[Fb'0160:0065''00''0''K:3:1''0150''02''''005' ]>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0160:0050''01''00''B:B''0020:0030']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0480:0220''02''33''B:B''0040:0070']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0140:0345''03''00''B:B''0020:0028']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0140:0310''04''00''B:B''0020:0028']>" & vbCr
                GetUPCText = GetUPCText & "<[Fb'0695:0065''06''0''K:3:1''0150''02''''005' ]>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0695:0050''07''00''B:B''0020:0030']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'1015:0220''08''33''B:B''0040:0070']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0675:0345''09''00''B:B''0020:0028']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0675:0310''10''00''B:B''0020:0028']>" & vbCr
                Name = Name?.Replace("'"c, ChrW(1))
                RetailPrice = RetailPrice?.Replace("'"c, ChrW(1))
                UPCComments = UPCComments?.Replace("'"c, ChrW(1))
                PullDate = PullDate?.Replace("'"c, ChrW(1))
                GetUPCText = GetUPCText & "<[Db'00''" & Left(UPC, 11) & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'01''" & Name & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'02''" & RetailPrice & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'03''" & UPCComments & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'04''DISPLAY UNTIL " & PullDate.Replace("Display Until", "") & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Db'06''" & Left(UPC, 11) & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'07''" & Name & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'08''" & RetailPrice & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'09''" & UPCComments & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'10''DISPLAY UNTIL " & PullDate.Replace("Display Until", "") & "']>" & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    GetUPCText = GetUPCText & "<[Pi'" & Format(IndexQuantity, "#0000") & "''000''2:C:6:2:0''0']>" & vbCr

                Else
                    GetUPCText = GetUPCText & "<[Pi'" & Format(CInt(Quantity / 2), "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                End If
                GetUPCText = GetUPCText.Replace("'", "ʺ")
                GetUPCText = GetUPCText.Replace(ChrW(1), "'"c)
            ElseIf UPCTypeId = 2 Then
                GetUPCText = "<[Cl'0396:1020:0364']>" & vbCr
                GetUPCText = GetUPCText & "<[Cc]>" & vbCr
                GetUPCText = GetUPCText & "<[Fa'0000:0000''1020:0364''A' ]>" & vbCr
                GetUPCText = GetUPCText & "<[Fb'0100:0065''00''0''K:3:1''0150''02''''005' ]>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0100:0050''01''00''B:B''0020:0030']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0460:0250''02''33''B:B''0040:0070']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0025:0280''03''00''B:B''0020:0028']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0175:0330''04''00''B:B''0020:0028']>" & vbCr
                GetUPCText = GetUPCText & "<[Fb'0635:0065''06''0''K:3:1''0150''02''''005' ]>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0635:0050''07''00''B:B''0020:0030']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0995:0250''08''33''B:B''0040:0070']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0560:0280''09''00''B:B''0020:0028']>" & vbCr
                GetUPCText = GetUPCText & "<[Fs'0710:0330''10''00''B:B''0020:0028']>" & vbCr
                Name = Name?.Replace("'"c, ChrW(1))
                RetailPrice = RetailPrice?.Replace("'"c, ChrW(1))
                UPCComments = UPCComments?.Replace("'"c, ChrW(1))
                PullDate = PullDate?.Replace("'"c, ChrW(1))
                GetUPCText = GetUPCText & "<[Db'00''" & Left(UPC, 11) & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'01''" & Name & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'02''" & RetailPrice & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'03''" & UPCComments & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'04''" & PullDate & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Db'06''" & Left(UPC, 11) & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'07''" & Name & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'08''" & RetailPrice & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'09''" & UPCComments & "']>" & vbCr
                GetUPCText = GetUPCText & "<[Ds'10''" & PullDate & "']>" & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    GetUPCText = GetUPCText & "<[Pi'" & Format(IndexQuantity, "#0000") & "''000''2:C:6:2:0''0']>" & vbCr

                Else
                    GetUPCText = GetUPCText & "<[Pi'" & Format(CInt(Quantity / 2), "#0000") & "''000''2:C:6:2:0''0']>" & vbCr
                End If
                GetUPCText = GetUPCText.Replace("'", "ʺ")
                GetUPCText = GetUPCText.Replace(ChrW(1), "'"c)
            ElseIf UPCTypeId = 5 Then
                '1x4 UPC
                GetUPCText = Chr(2) & "Kf0040"
                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                GetUPCText = GetUPCText & "1B22-0550-0350-175" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1911S000-1170-1950-0450-050" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "1911S000-1020-1780-0280-030" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911S000-0220-1800-0200-020" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000-0080-1850-0260-026" & Name & vbCr
                GetUPCText = GetUPCText & "Q" & Format(Quantity, "#0000") & vbCr
                GetUPCText = GetUPCText & "E"
                GetUPCText = GetUPCText.Replace("-", "")
            ElseIf UPCTypeId = 7 Then
                '1x4 UPC
                GetUPCText = Chr(2) & "Kf0040"
                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                GetUPCText = GetUPCText & "1B22-0400-0420-290" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1B22-0400-0420-077" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1911A10-0160-0227" & Name & vbCr
                GetUPCText = GetUPCText & "1911A10-0160-0014" & Name & vbCr
                GetUPCText = GetUPCText & "1911001-0045-0227-Display Until" & vbCr
                GetUPCText = GetUPCText & "1911001-0045-0014-Display Until" & vbCr
                GetUPCText = GetUPCText & "1911A08-0032-0230" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911A08-0032-0018" & PullDate & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    GetUPCText = GetUPCText & "Q" & Format(IndexQuantity, "#0000") & vbCr
                Else
                    GetUPCText = GetUPCText & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                GetUPCText = GetUPCText & "E"
                GetUPCText = GetUPCText.Replace("-", "")
            ElseIf UPCTypeId = 10 Then
                '1x4 UPC
                GetUPCText = Chr(2) & "Kf0040"
                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                GetUPCText = GetUPCText & "1B22-0400-0280-260" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1B22-0400-0280-047" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1911A08-0095-0257" & Name & vbCr
                GetUPCText = GetUPCText & "1911A08-0095-0044" & Name & vbCr
                GetUPCText = GetUPCText & "1911001-0015-0257" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911001-0015-0044" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911A08-0078-0300" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911A08-0078-0088" & PullDate & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    GetUPCText = GetUPCText & "Q" & Format(IndexQuantity, "#0000") & vbCr
                Else
                    GetUPCText = GetUPCText & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                GetUPCText = GetUPCText & "E"
                GetUPCText = GetUPCText.Replace("-", "")
            ElseIf UPCTypeId = 6 Then
                '1x4 UPC
                GetUPCText = Chr(2) & "Kf0040"
                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                GetUPCText = GetUPCText & "1B22-0550-0310-015" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1B22-0550-0310-230" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "1911S000-0010-0150-0230-024" & Name & vbCr
                GetUPCText = GetUPCText & "1911S000-0010-2300-0230-024" & Name & vbCr
                GetUPCText = GetUPCText & "1911S000-0120-0150-0200-020" & UPCComments & vbCr
                GetUPCText = GetUPCText & "1911S000-0120-2300-0200-020" & UPCComments & vbCr
                GetUPCText = GetUPCText & "4911S000-0350-1800-0430-041" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "4911S000-0350-3950-0430-041" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "1911S000-1000-0150-0270-025" & PullDate & vbCr
                GetUPCText = GetUPCText & "1911S000-1000-2300-0270-025" & PullDate & vbCr
                If Quantity / 2 > Int(Quantity / 2) Then
                    IndexQuantity = Quantity \ 2 + 1
                    GetUPCText = GetUPCText & "Q" & Format(IndexQuantity, "#0000") & vbCr
                Else
                    GetUPCText = GetUPCText & "Q" & Format(CInt(Quantity / 2), "#0000") & vbCr
                End If
                GetUPCText = GetUPCText & "E"
                GetUPCText = GetUPCText.Replace("-", "")
            ElseIf UPCTypeId = 8 Then
                Dim Lines() As String
                Dim Substr1, Substr2 As String

                '3x8 UPC
                GetUPCText = Chr(2) & "Kf0040"

                GetUPCText = GetUPCText & Chr(2) & "L"
                GetUPCText = GetUPCText & "D11" & vbCr
                GetUPCText = GetUPCText & "2B33-0550-1840-265" & Left(UPC, 11) & vbCr
                GetUPCText = GetUPCText & "2911S000-1350-3350-0200-020" & UPCComments & vbCr

                Try
                    GetUPCText = GetUPCText & "1911S000-1320-0500-0270-025" & CStr(PullDate.Split(":").GetValue(0)).Trim & ":" & vbCr
                    GetUPCText = GetUPCText & "1911S000-1150-0450-0270-025" & CStr(PullDate.Split(":").GetValue(1)).Trim & vbCr
                Catch ex As Exception

                End Try


                Lines = Name.Split(" ")
                If Name.Length < 14 Then

                    GetUPCText = GetUPCText & "1911S000-1540-1700-0290-026" & Name & vbCr
                Else
                    If Lines.Length = 1 Then

                        GetUPCText = GetUPCText & "1911S000-1540-1700-0290-026" & Left(Name, 14) & vbCr
                    Else
                        Substr1 = ""
                        Substr2 = ""
                        Dim WasSecondLineAssigned As Boolean = False
                        'Code to split string intwo seprate strings with one side has no more than 14 characters and the second side contains the last characters of the original string
                        For indice = 0 To Lines.Length - 1
                            If Not WasSecondLineAssigned Then
                                If (Substr1 + Lines(indice).Trim).Length < 14 OrElse Substr1.Trim = "" Then
                                    Substr1 += Lines(indice).Trim + " "
                                Else
                                    WasSecondLineAssigned = True
                                    Substr2 += Lines(indice).Trim + " "
                                End If
                            Else
                                If WasSecondLineAssigned Then
                                    Substr2 += Lines(indice).Trim + " "
                                End If
                            End If
                        Next
                        GetUPCText = GetUPCText & "1911S000-1540-1700-0290-026" & Left(Substr1.Trim, 14) & vbCr
                        GetUPCText = GetUPCText & "1911S000-1400-1700-0290-026" & Left(Substr2, 14).Trim & vbCr
                    End If
                End If
                GetUPCText = GetUPCText & "1911S000-0950-1700-0900-060" & RetailPrice & vbCr
                GetUPCText = GetUPCText & "Q" & Format(Quantity, "#0000") & vbCr
                GetUPCText = GetUPCText & "E"
                GetUPCText = GetUPCText.Replace("-", "")
            End If
            GetUPCText = GetUPCText?.Replace(ChrW(3), "-"c)
        End If
    End Function


#Region "Local Services Engine"

    ''' <summary>
    ''' Registers a computer and relay pair unless a row with the same trimmed RelayName and
    ''' MacAddress already exists. An existing row is left as it is, including its ComputerName.
    ''' Returns True when the check and any insert finish; any error is rethrown, so the method
    ''' never actually returns False.
    ''' </summary>
    Public Function SaveJalriNoLocalServicesEngine(ByVal ComputerName As String, ByVal RelayName As String, ByVal MacAddress As String) As Boolean
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim SqlCode As String = ""
        Dim Existstblrelay As Integer = 0
        Dim Result As Boolean = False


        Connection.Open()
        Cmd.Connection = Connection

        SqlCode = " SELECT COUNT(*) FROM tblJalriNoLocalServicesEngine  WHERE RelayName = " + FormatSQLString(RelayName.Trim()) + " AND MacAddress = " + FormatSQLString(MacAddress.Trim())

        Cmd.CommandText = SqlCode

        Try

            ' COUNT(*) always yields a number, and the returned Object converts implicitly to
            ' Integer.
            Existstblrelay = Cmd.ExecuteScalar

            If (Existstblrelay = 0) Then

                Cmd.CommandText = ""
                ' The insert stores the arguments untrimmed and stamps RegistrationDateTime with
                ' the database server's GETDATE(), not the client clock.
                Cmd.CommandText = " INSERT INTO tblJalriNoLocalServicesEngine(ComputerName, RelayName, RegistrationDateTime, MacAddress) VALUES ("
                Cmd.CommandText &= FormatSQLString(ComputerName) & ","
                Cmd.CommandText &= FormatSQLString(RelayName) & ","
                Cmd.CommandText &= "GETDATE(),"
                Cmd.CommandText &= FormatSQLString(MacAddress) & ")"
                Cmd.ExecuteNonQuery()

            End If

            Result = True

        Catch ex As Exception

            Result = False
            Throw ex

        Finally

            Connection.Close()
            Connection.Dispose()
            Cmd.Dispose()

        End Try

        Return Result

    End Function


#End Region


#Region "PrinterJobs"


    ''' <summary>
    ''' Adds a tblPrinterJobs row with StartDate taken from the server clock. QueuedDate is not set
    ''' here; UpdatePrinterJobs sets it later for the same Identifier.
    ''' </summary>
    Public Sub SavePrinterJobs(ByVal Identifier As String, ByVal Description As String, ByVal FileExtension As String, ByVal UserName As String)

        Dim connection As SqlConnection = New SqlConnection(Me.ConnString)
        Dim SqlCommand As SqlCommand = New SqlCommand
        connection.Open()
        SqlCommand.Connection = connection

        Try

            SqlCommand.CommandText = " INSERT INTO tblPrinterJobs " & _
                               " (  Identifier, Description, FileExtension, UserName, StartDate  ) " & _
                               " VALUES ( " & _
                               FormatSQLString(Identifier) & "," & _
                               FormatSQLString(Description) & "," & _
                               FormatSQLString(FileExtension) & "," & _
                               FormatSQLString(UserName) & "," & _
                               "GETDATE() )"


            SqlCommand.ExecuteNonQuery()


        Catch ex As Exception
            Throw ex
        Finally
            connection.Close()
            SqlCommand.Dispose()
            connection.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Stamps QueuedDate with the server time on every row whose Identifier matches. If nothing
    ''' matches, no row changes and no error is raised; if the identifier is duplicated, every
    ''' matching row is stamped.
    ''' </summary>
    Public Sub UpdatePrinterJobs(ByVal Identifier As String)
        Dim connection As SqlConnection = New SqlConnection(Me.ConnString)
        Dim SqlCommand As SqlCommand = New SqlCommand
        Dim SQLCode As String = ""
        connection.Open()
        SqlCommand.Connection = connection

        Try

            SQLCode = SQLCode & " UPDATE tblPrinterJobs "
            SQLCode = SQLCode & " SET QueuedDate = GETDATE() "
            SQLCode = SQLCode & " WHERE "
            SQLCode = SQLCode & " Identifier = " & FormatSQLString(Identifier)

            SqlCommand.CommandText = SQLCode
            SqlCommand.ExecuteNonQuery()


        Catch ex As Exception
            Throw ex
        Finally
            connection.Close()
            SqlCommand.Dispose()
            connection.Dispose()
        End Try
    End Sub


#End Region

End Class

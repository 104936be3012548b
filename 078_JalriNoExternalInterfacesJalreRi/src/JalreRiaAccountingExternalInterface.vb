Imports JalriNo.ExternalInterfaces.JalreRia.Enums
Imports JalriNo.DataAccess.Datasets
Imports JalriNo.Accounting.DataAccess
Imports JalriNo.Accounting.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Tools


''' <summary>
''' Reads one or more CSV inventory files and maps their rows onto one common layout. It matches
''' each row to an existing order line and recipe, then saves month-end customer inventory with
''' per-flower stem counts. Progress and failures are reported only through ExecutionEvent.
''' </summary>
Public Class JalreRiaAccountingExternalInterface

    ''' <summary>
    ''' Full paths of the CSV files to import; GetFilesCSV reads them in list order.
    ''' </summary>
    Protected _FileFullPath As List(Of String)
    Protected _JalriNoConnString As String
    Protected _UserFullName As String

#Region "Constructors"
    Public Sub New(ByVal FileFullPath As List(Of String), ByVal JalriNoConnString As String, ByVal UserFullName As String)
        _FileFullPath = FileFullPath
        _JalriNoConnString = JalriNoConnString
        _UserFullName = UserFullName
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Entry point: merges every file into one table shaped by GetDataTableStructure, then passes
    ''' that table and the list of paths to ImportAccountingOrderLinesCustomerInventory, so all
    ''' files are imported in a single run.
    ''' </summary>
    Public Sub GetFilesCSV()
        Dim dtFinalData As New DataTable
        Dim dtFileData As New DataTable

        Dim lstFiles As New List(Of String)
        dtFinalData = GetDataTableStructure()

        For Each filePath As String In _FileFullPath
            dtFileData = GetFileData(filePath)
            ' The path is recorded even when the file has no rows, so an empty file is still
            ' checked for prior import and registered afterwards.
            lstFiles.Add(filePath)
            For Each row As DataRow In dtFileData.Rows
                'se decide identificar el tipo de inventario de acuerdo al encabezado del archivo
                If dtFileData.Columns.Contains("num_item") Then
                    ' Files whose header contains num_item use this layout: InvDate is year-month
                    ' text from ano_cale and mes_cale, and Grower is fixed to RF.
                    Dim newRow As DataRow = dtFinalData.NewRow
                    newRow("InvDate") = row("ano_cale").ToString + "-" + row("mes_cale").ToString

                    newRow("Grower") = "RF"
                    newRow("Importer") = row("cod_come").ToString

                    newRow("OrderNumber") = row("num_pedi").ToString

                    ' VendorCode is built as code-dash-CCOD in both layouts, and the order-line
                    ' lookup later receives this combined text.
                    newRow("VendorCode") = row("cod_empa").ToString + "-" + row("cod_ccod").ToString
                    newRow("BoxCode") = row("cod_tpem").ToString
                    newRow("Boxes") = row("num_caja").ToString

                    'Inventory Type : 0 --> Cólgate , 1 --> Colgate Nuevo
                    newRow("InventoryTypeId") = 1

                    dtFinalData.Rows.Add(newRow)
                Else
                    Dim newRow As DataRow = dtFinalData.NewRow

                    Dim strArray As String()
                    Dim strFormatDate As String

                    ' The other layout's date is formatted as MM/dd/yyyy and split on the slash.
                    ' Part 2 is the year and part 0 the month, which gives the same year-month
                    ' text as the first layout. The day is dropped.
                    strFormatDate = Format(row("Inv Date"), "MM/dd/yyyy")
                    strArray = Split(strFormatDate, "/")
                    ' If the formatted value does not split into three parts, InvDate stays unset
                    ' for this row.
                    If strArray.Length > 2 Then
                        newRow("InvDate") = strArray(2).ToString + "-" + strArray(0).ToString
                    End If

                    newRow("Grower") = row("Grower").ToString
                    newRow("Importer") = row("Importer").ToString

                    newRow("OrderNumber") = row("OrderNumber").ToString

                    newRow("VendorCode") = row("Product Code").ToString + "-" + row("CCOD").ToString
                    newRow("BoxCode") = row("BoxSize").ToString
                    newRow("Boxes") = row("BoxesBalance").ToString

                    'Inventory Type : 0 --> Cólgate , 1 --> Colgate Nuevo
                    newRow("InventoryTypeId") = 0

                    dtFinalData.Rows.Add(newRow)
                End If
            Next

        Next

        ' Rows from all files go into one import call, together with every path read.
        ImportAccountingOrderLinesCustomerInventory(dtFinalData, lstFiles)
    End Sub

    ''' <summary>
    ''' Works in stages. It refuses the batch if any file was already imported, then converts every
    ''' row into an inventory entity. It saves the whole list in one call and only then registers
    ''' each file. Any stop before the save leaves nothing stored and no file registered. Exceptions
    ''' are caught here and reported as events, not rethrown.
    ''' </summary>
    Public Sub ImportAccountingOrderLinesCustomerInventory(ByRef dt As DataTable, ByVal FilesName As List(Of String))
        Dim AccountingYear As Integer
        Dim AccountingMonth As Integer
        Dim ExternalSalesManagerProduct As String
        Dim ExternalSalesManagerEdi As String
        Dim Bunches As Decimal

        Dim EDIDataMng As New DataManagerSales(_JalriNoConnString)
        Dim AccountingDataMng As New DataManagerAccounting(_JalriNoConnString)
        Dim ProductsDataMng As New DataManagerProducts(_JalriNoConnString)
        Dim dbManager As New Accounting.DataAccess.DBManagerAccounting(_JalriNoConnString)
        Dim lstOrderLinesCustomerInventory As New List(Of AccountingOrderLinesCustomerInventory)
        Dim dr As DataRow
        Dim Recipe As New DataTable
        Dim AccountingMonthEndClosingId As Integer?
        Dim IsCombo As Integer
        Dim Stems As Integer

        Try
            ' Checked before any row is processed: one file name already recorded under this
            ' interface key, compared by name without folder, aborts the whole batch.
            For Each FileName As String In FilesName

                Dim fInfo As New System.IO.FileInfo(FileName)

                If EDIDataMng.ExistsExternalInterfacesFile("JalreRia_CSV_AccountingExternalInterface", fInfo.Name) Then
                    RaiseEvent ExecutionEvent(New ExecutionEventArgs(ExecutionEventType.Error, "Import Process", String.Concat("The Files '", fInfo.Name, "' was already imported.")))
                    Exit Sub
                End If

            Next

            RaiseEvent ExecutionEvent(New ExecutionEventArgs(ExecutionEventType.Success, "Import Process", "Import Process Started"))


            ' Each row must resolve to an order line and to a month-end closing. The first row
            ' that fails either check raises an Error event and ends the import before anything is
            ' saved.
            For Each row As DataRow In dt.Rows
                Dim AccountingOrderLinesCustomerInventory As AccountingOrderLinesCustomerInventory
                Dim flowersInventory As AccountingOrderLinesCustomerFlowersInventory

                ExternalSalesManagerEdi = row("Importer").ToString
                ExternalSalesManagerProduct = row("OrderNumber").ToString
                Dim strVendorCode As String = row("VendorCode").ToString
                Dim BoxSize As String = row("BoxCode").ToString

                ' The order line is found by importer, order number, vendor code and box code, all
                ' taken as text from the merged row. Its LineId, RecipeId and Bunches feed the
                ' entity below.
                dr = EDIDataMng.GetJalreRiaOrdelines(ExternalSalesManagerEdi, ExternalSalesManagerProduct, strVendorCode, BoxSize)
                If Not dr Is Nothing Then

                    Dim strArrayExcel As String()

                    ' InvDate is year-month text, so part 0 is the year and part 1 the month. A
                    ' missing or non-numeric part throws and lands in the Catch block.
                    strArrayExcel = Split(row("InvDate"), "-")

                    AccountingYear = Int32.Parse(strArrayExcel(0).ToString)
                    AccountingMonth = Int32.Parse(strArrayExcel(1).ToString)

                    ' Without a month-end closing id for that year and month, the entity cannot be
                    ' attached, so the import stops.
                    AccountingMonthEndClosingId = AccountingDataMng.GetAccountingMonthEndClosingId(AccountingYear, AccountingMonth)
                    If AccountingMonthEndClosingId.HasValue Then

                        AccountingOrderLinesCustomerInventory = New AccountingOrderLinesCustomerInventory

                        ' -1 marks an entity that is not yet stored; the save call receives it
                        ' with this value.
                        AccountingOrderLinesCustomerInventory.Id = -1
                        AccountingOrderLinesCustomerInventory.AccountingMonthEndClosingId = CInt(AccountingMonthEndClosingId)
                        AccountingOrderLinesCustomerInventory.InventoryTypeId = CInt(row("InventoryTypeId").ToString)
                        AccountingOrderLinesCustomerInventory.OrderLineId = CInt(dr("LineId").ToString)
                        AccountingOrderLinesCustomerInventory.RecipeId = CInt(dr("RecipeId").ToString)

                        AccountingOrderLinesCustomerInventory.Boxes = CInt(row("Boxes").ToString)
                        Bunches = CDec(dr("Bunches").ToString)

                        ' The recipe is exploded into flower rows. Each row becomes one child
                        ' record carrying type, color, grade and variety ids and a stem count.
                        Recipe = ProductsDataMng.GetProductFlowersExplosion(CInt(dr("RecipeId").ToString))
                        For Each rw As DataRow In Recipe.Rows

                            flowersInventory = New AccountingOrderLinesCustomerFlowersInventory

                            flowersInventory.Id = -1
                            ' The child's parent id is also -1; it is tied to its parent only by
                            ' being added to that parent's collection.
                            flowersInventory.AccountingOrderLinesCustomerInventoryId = -1
                            flowersInventory.FlowerTypeId = CInt(rw("TypeId").ToString)
                            flowersInventory.FlowerColorId = CInt(rw("ColorId").ToString)
                            flowersInventory.FlowerGradeId = CInt(rw("GradeId").ToString)
                            flowersInventory.FlowerVarietyId = CInt(rw("VarietyId").ToString)

                            IsCombo = CInt(rw("IsCombo").ToString)

                            ' Stem counts. A combo row uses recipe stems times boxes, so 25 stems
                            ' and 4 boxes give 100. Otherwise bunches from the order line also
                            ' multiply in, so 10 bunches, 25 stems and 4 boxes give 1000. The
                            ' Double product is stored in an Integer.
                            If IsCombo = 1 Then
                                Stems = CType(rw("Stems").ToString, Double) * CType(row("Boxes").ToString, Double)
                                flowersInventory.Stems = Stems

                            Else
                                Stems = CDbl(Bunches) * CType(rw("Stems").ToString, Double) * CType(row("Boxes").ToString, Double)
                                flowersInventory.Stems = Stems

                            End If

                            flowersInventory.Stems = Stems
                            AccountingOrderLinesCustomerInventory.AccountingOrderLinesCustomerFlowersInventories.Add(flowersInventory)
                        Next
                        lstOrderLinesCustomerInventory.Add(AccountingOrderLinesCustomerInventory)

                    Else
                        RaiseEvent ExecutionEvent(New ExecutionEventArgs(ExecutionEventType.Error, "Error", String.Concat("AccountingMonthEndClosign not is defined for: ", AccountingYear.ToString, " - ", AccountingMonth.ToString)))
                        Exit Sub
                    End If

                Else
                    RaiseEvent ExecutionEvent(New ExecutionEventArgs(ExecutionEventType.Error, "Error", String.Concat("Order line not found for: ", ExternalSalesManagerEdi, " - ", ExternalSalesManagerProduct, " - ", strVendorCode, " - ", BoxSize)))
                    Exit Sub
                End If
            Next

            ' All entities from all files go in one call, reached only after every row passed
            ' validation.
            dbManager.SaveAccountingOrderLinesCustomerInventory(lstOrderLinesCustomerInventory)

            Dim fInfoBack As System.IO.FileInfo

            ' Files are registered under the interface key only after the save returns, which is
            ' what lets the duplicate check at the start reject them on a later run. An empty
            ' table and the user's name are stored with each file.
            For Each strFileName As String In FilesName
                Dim dtEmpty As New DataTable

                fInfoBack = New System.IO.FileInfo(strFileName)
                EDIDataMng.SaveExternalInterfacesFiles("JalreRia_CSV_AccountingExternalInterface", New System.IO.FileInfo(strFileName), dtEmpty, _UserFullName, Nothing)

            Next

            RaiseEvent ExecutionEvent(New ExecutionEventArgs(ExecutionEventType.Success, "Import Process", "Import Process Finished"))

        Catch ex As Exception
            Dim strErrorDescription As String = ex.Message
            If strErrorDescription.Length > 1999 Then strErrorDescription = strErrorDescription.Substring(0, 1999)
            ' Any exception, including parse failures and save errors, becomes a Fatal Error event
            ' that uses the exception's source. If it occurs before or during the registration
            ' loop, later files stay unregistered.
            RaiseEvent ExecutionEvent(New ExecutionEventArgs(ExecutionEventType.Error, ex.Source, String.Concat("Fatal: ", ex.Message)))
        End Try

    End Sub

    ''' <summary>
    ''' Reads one CSV file through ExcelManager, querying it by the file's bare name in brackets, as
    ''' in SELECT * FROM [name.csv].
    ''' </summary>
    Protected Function GetFileData(ByVal FilePath As String) As DataTable
        Dim excelMng As New Excel.ExcelManager
        Dim fInfo As New System.IO.FileInfo(FilePath)

        Return Excel.ExcelManager.ReadCSVFile(FilePath, "SELECT * FROM [" + fInfo.Name + "]")
    End Function

    ''' <summary>
    ''' Builds the empty merged layout: seven nullable string columns, then InventoryTypeId as a
    ''' nullable Int32 at index 7. Boxes is kept as text and converted to Integer only during
    ''' import.
    ''' </summary>
    Public Function GetDataTableStructure() As DataTable
        Dim dt As New DataTable

        'INDICES DE LA ESTRUCTURA
        '========================
        '0 --> InvDate
        '1 --> Grower
        '2 --> Importer
        '3 --> OrderNumber
        '4 --> VendorCode
        '5 --> BoxCode
        '6 --> Boxes

        Dim dcInvDate As New DataColumn
        dcInvDate.ColumnName = "InvDate"
        dcInvDate.DataType = System.Type.GetType("System.String")
        dcInvDate.AllowDBNull = True
        dcInvDate.DefaultValue = Nothing
        dt.Columns.Add(dcInvDate)

        Dim dcGrower As New DataColumn
        dcGrower.ColumnName = "Grower"
        dcGrower.DataType = System.Type.GetType("System.String")
        dcGrower.AllowDBNull = True
        dcGrower.DefaultValue = Nothing
        dt.Columns.Add(dcGrower)

        Dim dcImporter As New DataColumn
        dcImporter.ColumnName = "Importer"
        dcImporter.DataType = System.Type.GetType("System.String")
        dcImporter.AllowDBNull = True
        dcImporter.DefaultValue = Nothing
        dt.Columns.Add(dcImporter)

        Dim dcOrderNumber As New DataColumn
        dcOrderNumber.ColumnName = "OrderNumber"
        dcOrderNumber.DataType = System.Type.GetType("System.String")
        dcOrderNumber.AllowDBNull = True
        dcOrderNumber.DefaultValue = Nothing
        dt.Columns.Add(dcOrderNumber)

        Dim dcVendorCode As New DataColumn
        dcVendorCode.ColumnName = "VendorCode"
        dcVendorCode.DataType = System.Type.GetType("System.String")
        dcVendorCode.AllowDBNull = True
        dcVendorCode.DefaultValue = Nothing
        dt.Columns.Add(dcVendorCode)

        Dim dcBoxCode As New DataColumn
        dcBoxCode.ColumnName = "BoxCode"
        dcBoxCode.DataType = System.Type.GetType("System.String")
        dcBoxCode.AllowDBNull = True
        dcBoxCode.DefaultValue = Nothing
        dt.Columns.Add(dcBoxCode)

        Dim dcBoxes As New DataColumn
        dcBoxes.ColumnName = "Boxes"
        dcBoxes.DataType = System.Type.GetType("System.String")
        dcBoxes.AllowDBNull = True
        dcBoxes.DefaultValue = Nothing
        dt.Columns.Add(dcBoxes)

        Dim dcInventoryType As New DataColumn
        dcInventoryType.ColumnName = "InventoryTypeId"
        dcInventoryType.DataType = System.Type.GetType("System.Int32")
        dcInventoryType.AllowDBNull = True
        dcInventoryType.DefaultValue = Nothing
        dt.Columns.Add(dcInventoryType)

        Return dt
    End Function
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised at start, at finish and on every error. Attach a handler before importing, because
    ''' the import catches its own exceptions and reports them only here.
    ''' </summary>
    Public Event ExecutionEvent(ByVal ExecutionEventArgs As ExecutionEventArgs)
#End Region


End Class

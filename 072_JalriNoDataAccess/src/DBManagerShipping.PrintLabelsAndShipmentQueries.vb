Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports System
Imports System.Drawing.Printing
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports System.Collections.Generic
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Companies.DataAccess

Partial Public Class DBManagerShipping
    Inherits DBManagerCommon

    ''' <summary>
    ''' Converts a non-negative decimal number held in a string into its digits in base nBase (2 to
    ''' 36). Digits 0-9 are written as '0'-'9' and 10-35 as 'A'-'Z'. When conSeparador is set, a
    ''' space is inserted between groups of four digits counted from the right. When trimStart is
    ''' set, leading spaces and zeros are stripped from the result. For example, "255" in base 16
    ''' gives "FF", and "1048575" in base 16 with the separator gives "F FFFF".
    ''' </summary>
    Public Shared Function ToNumBase(ByVal num As String, ByVal nBase As Integer, ByVal conSeparador As Boolean, ByVal trimStart As Boolean) As String
        Dim Salida As String = ""           ' Variable de trabajo
        Dim Decimal_numero As ULong         ' Auxiliar de conversión
        ' Convert.ToUInt64 throws on text that is not an unsigned integer, so negative or
        ' non-numeric input never reaches the loop.
        Decimal_numero = Convert.ToUInt64(num)
        ' En el caso de que el numero sea 0 devolvemos el 0
        ' sin más intermediación
        If Decimal_numero = 0 And Not conSeparador And Not trimStart Then
            Return "0"
        End If
        ' Verificamos que nos dan una base válida para trabajar
        If nBase < 2 OrElse nBase > 36 Then
            Throw New ArgumentOutOfRangeException("La base debe ser como máximo 36 y como mínimo 2")
        End If

        Dim contSeparador As Integer = 0
        Dim numberAux As ULong = Decimal_numero

        ' Aquí comenzamos con la conversión
        While (numberAux > 0)
            Dim Resto As Integer
            Resto = CInt(numberAux Mod CULng(nBase))
            numberAux = numberAux \ CULng(nBase)
            ' Adding 55 maps remainders 10-35 onto 'A'-'Z' (10 + 55 = 65, which is 'A'). Adding 48
            ' maps 0-9 onto '0'-'9'.
            If Resto > 9 Then
                Salida += ChrW(Resto + 55)
            Else
                Salida += ChrW(Resto + 48)
            End If
            ' The space is appended after every fourth digit while the string is still reversed,
            ' so after reversal groups are counted from the rightmost digit. When the digit count
            ' is a multiple of four, the reversed string starts with a space.
            If conSeparador Then
                contSeparador += 1
                If contSeparador = 4 Then
                    contSeparador = 0
                    Salida = Salida + " "
                End If
            End If
        End While
        ' Reverses the characters to restore most-significant-first order, including the separator
        ' spaces.
        Dim da As Char() = Salida.ToCharArray()
        Array.Reverse(da)
        Salida = ""
        For Each caracter In da
            Salida = Salida + caracter
        Next
        ' TrimStart removes the leading separator a multiple-of-four digit count leaves behind.
        ' TrimEnd only affects trailing spaces.
        If trimStart Then
            Return Salida.TrimStart(" 0".ToCharArray).TrimEnd()
        Else
            Return Salida.TrimEnd()
        End If

    End Function

    ''' <summary>
    ''' Rebuilds a comma-separated id list by parsing each item as an Int32 under the invariant
    ''' culture and writing it back. Only integer text ends up in the IN (...) clauses that callers
    ''' build from the list. For example, " 12, -3" becomes "12,-3".
    ''' </summary>
    Private Shared Function FormatIdList(ByVal Ids As String) As String
        Dim Values As New List(Of String)
        ' A part that is empty, non-numeric or out of Int32 range makes Integer.Parse throw, so
        ' the exception surfaces in the caller. An empty input string yields one empty part and
        ' therefore throws as well.
        For Each Part As String In Ids.Split(","c)
            Values.Add(Integer.Parse(Part.Trim(), Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", Values)
    End Function

#Region "PrintLabels"

    ''' <summary>
    ''' Sends Text to the named printer as a single raw document of one page. It returns False when
    ''' the printer cannot be opened or any call throws, and True once the job has been ended and
    ''' the handle closed.
    ''' </summary>
    Private Function PrintLabels(ByVal PrinterName As String, ByVal Text As String) As Boolean
        Try
            Dim hPrinter As IntPtr

            Dim iStatus As Integer
            Dim iJob As Integer
            Dim di As New DOC_INFO_1
            Dim Written As Integer

            ' A zero status means no handle was obtained, so the method stops before starting a
            ' job.
            iStatus = OpenPrinter(PrinterName, hPrinter, 0)
            If iStatus = 0 Then Return False
            With di
                .pDocName = "MyDoc"
                .pOutputFile = Nothing
                .pDatatype = Nothing
            End With

            ' Level 1 matches the DOC_INFO_1 structure passed. With a null data type the printer's
            ' default is used for the job.
            iJob = StartDocPrinter(hPrinter, 1, di)

            'Print the label.
            StartPagePrinter(hPrinter)
            ' The whole label script is written in one call between the page start and page end
            ' calls.
            WritePrinter(hPrinter, Text, Len(Text), Written)
            EndPagePrinter(hPrinter)

            'End the print job...
            EndDocPrinter(hPrinter)
            ClosePrinter(hPrinter)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the label script stored for a printer model and label type pair. ISNULL turns a
    ''' stored NULL script into an empty string. When no row matches, ExecuteScalar yields Nothing,
    ''' and the method returns Nothing.
    ''' </summary>
    Public Function GetLabelTemplate(ByVal PrinterModelId As Integer, ByVal ShippingLabelId As Integer) As String
        Dim cnn As New SqlConnection(ConnString)
        Dim cdw As New SqlCommand
        Dim Current As String = ""

        Dim Query As String = ""
        ' Both ids are Integers, so their text can only be digits with an optional sign.
        Query = "SELECT ISNULL(Script,'') FROM tblShippingLabelPrinterModelScripts "
        Query += " WHERE PrinterModelId = " & PrinterModelId.ToString() + " AND ShippingLabelId = " & ShippingLabelId.ToString()

        cdw.Connection = cnn
        cdw.Connection.Open()

        Try
            With cdw
                .CommandType = CommandType.Text
                .CommandText = Query
                ' The scalar is the first column of the first row, which is the script text.
                Current = .ExecuteScalar()
            End With
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cnn.Dispose()
            cdw.Dispose()
        End Try
        Return Current
    End Function

    ''' <summary>
    ''' Clears the box counts of the listed shipments and deactivates them. The steps are deleting
    ''' the lines' serial numbers, zeroing the line boxes, then zeroing and deactivating the
    ''' shipment headers. It returns False on any exception, including a malformed id list.
    ''' </summary>
    Public Function UpdateOrderShipmentToZero(ByVal OrderShipmentIds As String, Optional ByVal Command As SqlCommand = Nothing) As Boolean
        Dim OwnConnection As SqlConnection = Nothing
        Try
            ' Without a caller command, the method opens its own connection and transaction and
            ' commits them itself. With a caller command, it runs inside the caller's transaction
            ' and leaves commit or rollback to the caller.
            If Command Is Nothing Then
                OwnConnection = New SqlConnection(ConnString)
                OwnConnection.Open()
                Command = OwnConnection.CreateCommand()
                Command.Transaction = OwnConnection.BeginTransaction()
            End If
            ' Parsed inside the Try, so a bad id list is reported as False rather than thrown.
            Dim IdList As String = FormatIdList(OrderShipmentIds.Trim())
            ' Serial numbers are deleted first because the subquery finds them through the
            ' shipment lines of the listed shipments.
            Command.CommandText = " DELETE tblOrderShipmentLinesSerialNumbers " _
                & " WHERE OrderShipmentLineId in( SELECT OrderShipmentLineId FROM tblOrderShipmentLines " _
                & " WHERE OrderShipmentId IN (" + IdList + "))"
            Command.ExecuteNonQuery()
            ' In one UPDATE every right-hand side reads the pre-update row, so BoxesSent receives
            ' the box count the line had before Boxes is set to 0. For example, a line with 8
            ' boxes ends with Boxes 0 and BoxesSent 8.
            Command.CommandText = " UPDATE tblOrderShipmentLines SET " _
                & "  Boxes = 0, " _
                & "  FullBoxes = 0, " _
                & "  BoxesSent = Boxes " _
                & " WHERE OrderShipmentId IN (" + IdList + ")"
            Command.ExecuteNonQuery()
            ' The header is zeroed and marked inactive, which removes it from queries filtered on
            ' Active = 1 or Boxes > 0.
            Command.CommandText = " UPDATE tblOrderShipments SET " _
                & "  Boxes = 0, " _
                & "  FullBoxes = 0, " _
                & "  Active = 0 " _
                & " WHERE OrderShipmentId IN (" + IdList + ")"
            Command.ExecuteNonQuery()
            ' Only the transaction this method opened is committed here. If an exception stops the
            ' method earlier, disposing its own connection discards the uncommitted work.
            If OwnConnection IsNot Nothing Then Command.Transaction.Commit()
        Catch ex As Exception
            Return False
        Finally
            If OwnConnection IsNot Nothing Then
                Command.Dispose()
                OwnConnection.Dispose()
            End If
        End Try
        Return True
    End Function

    Public Function GetOrderShipment(ByVal InvoiceId As Integer) As Integer


    End Function

    ''' <summary>
    ''' Returns the rows of qryOrderShipmentLinesInvoiceLines whose Invoice column equals the value
    ''' passed, ordered by shipment line. When ContextCommand is supplied, the overload that takes a
    ''' command is used.
    ''' </summary>
    Public Function GetOrderShipmentLinesInvoiceLinesDataTable(OrderShipmentId As Integer,
                                                           Optional ContextCommand As SqlCommand = Nothing) As DataTable
        Dim Query As String = " SELECT * " _
       & " FROM qryOrderShipmentLinesInvoiceLines " _
       & " WHERE Invoice = " & OrderShipmentId.ToString() _
         & " ORDER BY OrderShipmentLineId ASC "

        If ContextCommand Is Nothing Then
            Return GetDataTable(Query)
        Else
            Return GetDataTable(Query, ContextCommand)
        End If
    End Function

    ''' <summary>
    ''' Returns every serial number row stored for one shipment line. The query goes through the
    ''' command-taking overload when a command is supplied.
    ''' </summary>
    Public Function GetOrderShipmentAWBNumberMasterAndHome(ByVal OrdershipmentLineId As Integer,
                                                       Optional ContextCommand As SqlCommand = Nothing) As DataTable
        Dim Query As String = " SELECT *" _
        & " FROM tblOrderShipmentLinesSerialNumbers" _
        & " WHERE OrdershipmentLineId = " & OrdershipmentLineId.ToString().Trim()

        If ContextCommand Is Nothing Then
            Return GetDataTable(Query)
        Else
            Return GetDataTable(Query, ContextCommand)
        End If

    End Function

    ''' <summary>
    ''' Returns serial number rows for the shipments on one calendar day that have the given name
    ''' and consecutive value and still carry boxes.
    ''' </summary>
    Public Function GetDataTableOrderShipmentSerials(ShipmentName As String, ShipmentDate As Date, Consecutive As String) As DataTable
        ' The date is written as invariant yyyyMMdd, spanning 00:00 to 23:59 of that day. The name
        ' is compared after LTRIM on the column and Trim on the argument, and single quotes in
        ' both strings are doubled.
        Dim Query As String = " SELECT *" _
        & " FROM qryOrderShipmentLinesSerialNumbers " _
        & " WHERE ShipmentDate >= '" + ShipmentDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00' " _
        & " AND ShipmentDate <= '" + ShipmentDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 23:59'" _
        & " AND LTRIM(ShipmentName) = '" & ShipmentName.Trim().Replace("'", "''") + "' AND Boxes>0 AND Consecutive ='" + Consecutive.Trim().Replace("'", "''") + "'"

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Computes the cost per pack unit for the lines of a shipment that carry the given serial
    ''' consecutive. Orders whose SalesProgram is 2 are excluded.
    ''' </summary>
    Public Function GetBoxCost(ByVal OrderShipmentId As Integer, ByVal Consecutive As String) As Decimal
        ' Cost per unit is invoice line TotalCost divided by its Boxes and then by the order line
        ' Pack, or 0 when Boxes is 0. For example, TotalCost 120, Boxes 4 and Pack 10 give 120 / 4
        ' = 30, then 30 / 10 = 3.
        Dim Query As String = " SELECT CASE WHEN tblInvoiceLines.Boxes > 0 THEN  ISNULL((tblInvoiceLines.TotalCost / tblInvoiceLines.Boxes) " _
                            & " / tblOrderLines.Pack, 0) ELSE 0 END AS CostUnitPack " _
                            & " FROM tblInvoices INNER JOIN " _
                            & " tblInvoiceLines ON tblInvoices.InvoiceTypeId = tblInvoiceLines.InvoiceTypeId AND tblInvoices.Invoice = tblInvoiceLines.Invoice INNER JOIN " _
                            & " tblOrderLines ON tblInvoiceLines.OrderLineId = tblOrderLines.LineId INNER JOIN  " _
                            & "  tblOrderShipmentLines ON tblOrderLines.LineId = tblOrderShipmentLines.OrderLineId INNER JOIN " _
                            & " tblOrderShipmentLinesSerialNumbers ON " _
                            & "  tblOrderShipmentLines.OrderShipmentLineId = tblOrderShipmentLinesSerialNumbers.OrderShipmentLineId " _
                            & " INNER JOIN tblOrders ON  " _
                            & " tblOrders.OrderId = tblOrderLines.OrderId" _
                            & " WHERE tblInvoices.OrderShipmentId = " + OrderShipmentId.ToString() + " AND tblOrderShipmentLinesSerialNumbers.Consecutive = '" + Consecutive.Trim.Replace("'", "''") + "'" _
                            & " AND tblOrders.SalesProgram  <> 2"
        ' When several rows match, the scalar is taken from the first row only. A missing result
        ' is turned into 0 on the next line.
        Dim Value As Decimal? = GetScalar(Query)
        If Not Value.HasValue Then Value = 0
        Return Value
    End Function

    ''' <summary>
    ''' Lists the shipments of one day with their total boxes (TotalBoxes) and their count of lines
    ''' with a non-null Boxes (TotalLines).
    ''' </summary>
    Public Function GetShipmentNames(ByVal DateShipment As Date) As DataTable
        Dim Query As String
        ' The filter keeps shipments whose box sum and line count are both non-zero or both zero.
        ' Shipments with lines but no boxes are dropped. For example, 2 lines with 5 boxes is
        ' kept, no lines at all is kept, and 3 lines with 0 boxes is excluded.
        Query = " SELECT tblOrderShipments.OrderShipmentId, tblOrderShipments.Name, " _
                             & " (SELECT ISNULL(SUM(tblOrderShipmentLines.Boxes),0)FROM tblOrderShipmentLines" _
                                      & " WHERE tblOrderShipmentLines.OrderShipmentId = tblOrderShipments.OrderShipmentId) AS TotalBoxes," _
                             & " (SELECT ISNULL(COUNT(tblOrderShipmentLines.Boxes),0)FROM tblOrderShipmentLines" _
                                      & " WHERE tblOrderShipmentLines.OrderShipmentId = tblOrderShipments.OrderShipmentId) AS TotalLines" _
                             & " FROM tblOrderShipments  " _
                             & " WHERE (tblOrderShipments.ShipmentDate BETWEEN '" + DateShipment.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) _
                             & " 00:00' AND '" + DateShipment.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 23:59') " _
                             & " AND (((SELECT ISNULL(SUM(tblOrderShipmentLines.Boxes),0)FROM tblOrderShipmentLines " _
                                      & " WHERE tblOrderShipmentLines.OrderShipmentId = tblOrderShipments.OrderShipmentId) <> 0 " _
                                      & " AND  " _
                                      & " (SELECT ISNULL(COUNT(tblOrderShipmentLines.Boxes),0)FROM tblOrderShipmentLines  " _
                                      & " WHERE tblOrderShipmentLines.OrderShipmentId = tblOrderShipments.OrderShipmentId)<>0) " _
                             & " OR " _
                             & " ((SELECT ISNULL(SUM(tblOrderShipmentLines.Boxes),0)FROM tblOrderShipmentLines  " _
                                      & " WHERE tblOrderShipmentLines.OrderShipmentId = tblOrderShipments.OrderShipmentId) = 0 " _
                                      & " AND  " _
                                      & " (SELECT ISNULL(COUNT(tblOrderShipmentLines.Boxes),0)FROM tblOrderShipmentLines  " _
                                      & " WHERE tblOrderShipmentLines.OrderShipmentId = tblOrderShipments.OrderShipmentId)=0)) "
        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Saves an open-market sale order and merges its lines into an existing shipment. Sale lines
    ''' already on the shipment get their box counts replaced, and new ones are appended with fresh
    ''' line numbers. The shipment lines and their planning are then saved in one transaction, and
    ''' the saved order is returned.
    ''' </summary>
    Public Function SaveOpenMarket(ByVal SaleOrder As SaleOrder, ByVal ShipmentId As Integer) As SaleOrder
        Dim oDBManagerProducts As New DBManagerProducts(ConnString)
        Dim oDBManagerSales As New DBManagerSales(ConnString)
        Dim oDBManagerShipping As New DBManagerShipping(ConnString)
        Dim Cont As Integer = -1 'For PN
        Dim cdw As New SqlCommand
        Dim cnx = New SqlConnection(ConnString)
        cnx.Open()
        Dim SqlTrans = cnx.BeginTransaction
        cdw.Connection = cnx
        cdw.CommandType = CommandType.Text
        cdw.Transaction = SqlTrans
        Dim mySaleOrder As SaleOrder
        Try
            '>Get Shipment
            Dim oOrderShipment As ThinOrderShipment = oDBManagerShipping.GetThinOrderShipment(ShipmentId, Nothing)
            oOrderShipment.Lines = oDBManagerShipping.GetThinOrderShipmentLines(ShipmentId)

            '<Save Sale
            mySaleOrder = oDBManagerSales.SaveSaleOrderFixed(SaleOrder)

            '>Prepare OrderShipmentLines
            For Each osl As ThinOrderShipmentLine In oOrderShipment.Lines
                If osl.LineNumber > Cont Then
                    Cont = osl.LineNumber
                End If
            Next
            ' Each sale line is matched to a shipment line by OrderLineId = sale line Id.
            ' NewLineAdd actually marks that a match was found and updated.
            For Each oSaleOrderLine In mySaleOrder.Lines
                Dim EntityId = oSaleOrderLine.Id
                Dim NewLineAdd As Boolean = False
                ' Exit For stops at the first matching shipment line, so only one line per order
                ' line is updated.
                For Each osl As ThinOrderShipmentLine In oOrderShipment.Lines
                    If osl.OrderLineId = EntityId Then
                        osl.Boxes = oSaleOrderLine.Boxes
                        osl.FullBoxes = GetEquivalentFullBoxes(oSaleOrderLine.BoxCode, oSaleOrderLine.Boxes, cdw)
                        NewLineAdd = True
                        Exit For
                    End If
                Next
                ' An unmatched sale line becomes a new shipment line on this shipment. Its
                ' FullBoxes come from the box code and box count, computed on the same command.
                If Not NewLineAdd Then
                    Cont = Cont + 1
                    Dim nShipmentLine = New ThinOrderShipmentLine
                    nShipmentLine.OrderLineId = oSaleOrderLine.Id
                    nShipmentLine.Boxes = oSaleOrderLine.Boxes
                    nShipmentLine.FullBoxes = GetEquivalentFullBoxes(oSaleOrderLine.BoxCode, oSaleOrderLine.Boxes, cdw)
                    nShipmentLine.LineNumber = Cont
                    nShipmentLine.OrderShipmentId = oOrderShipment.Id
                    oOrderShipment.Lines.Add(nShipmentLine)
                End If
            Next

            ' All shipment lines are saved, the untouched existing ones included, before planning
            ' is written for them.
            oDBManagerShipping.SaveOrderShipmentLines(oOrderShipment.Lines, cdw, True)
            '>Save Boxes in Planing
            For Each Line As ThinOrderShipmentLine In oOrderShipment.Lines
                SaveOrdershipmentPlanning(Line, cdw)
            Next

            cdw.Transaction.Commit()
        Catch ex As Exception
            cdw.Transaction.Rollback()
            Throw
        Finally
            cdw.Connection.Close()
            cdw.Connection.Dispose()
            cdw.Dispose()
        End Try

        Return mySaleOrder
    End Function

    ''' <summary>
    ''' Reports whether an order line still has boxes left to ship. It returns True when ordered
    ''' boxes exceed shipped boxes, and False when they are equal or shipped is greater. It also
    ''' returns True when the query finds no row, which happens when the line does not exist or has
    ''' no shipment lines, because of the INNER JOIN.
    ''' </summary>
    Public Function IsAvailableBoxes(ByVal OrderLineId As Integer, ByVal shipmentIds As String) As Boolean
        Dim IsAvailable As Boolean = True
        Dim Query As String
        Query = " SELECT tblOrderLines.LineId, tblOrderLines.Boxes AS SaleBoxes, "
        ' In VB, string = treats Nothing as "", so a Nothing list also sums over every shipment
        ' line. With a list, the subquery ignores boxes on the listed shipments, so shipments
        ' being edited are not counted against the order. For example, 10 ordered with 7 on other
        ' shipments gives True.
        If shipmentIds = "" Then
            Query += " SUM(tblOrderShipmentLines.Boxes) AS ShipmentBoxes "
        Else
            Query += "(SELECT ISNULL(SUM(Shipments.Boxes),0) FROM tblOrderShipmentLines AS Shipments " _
                    & " WHERE Shipments.OrderLineId = " & OrderLineId.ToString() _
            & "  AND Shipments.OrderShipmentId NOT IN (" & FormatIdList(shipmentIds.ToString()) & ")) AS ShipmentBoxes  "
        End If
        Query += " FROM tblOrderLines INNER JOIN tblOrderShipmentLines ON tblOrderLines.LineId = tblOrderShipmentLines.OrderLineId " _
                & " WHERE(tblOrderLines.LineId = " & OrderLineId.ToString() & ") "
        Query += " GROUP BY tblOrderLines.LineId, tblOrderLines.Boxes"
        Dim dataTable As DataTable = GetDataTable(Query)
        ' An empty result leaves IsAvailable at its initial True.
        If dataTable IsNot Nothing AndAlso dataTable.Rows.Count > 0 Then
            If CType(dataTable.Rows(0)("SaleBoxes"), Integer) = CType(dataTable.Rows(0)("ShipmentBoxes"), Integer) Then
                IsAvailable = False
            Else
                If CType(dataTable.Rows(0)("SaleBoxes"), Integer) > CType(dataTable.Rows(0)("ShipmentBoxes"), Integer) Then
                    IsAvailable = True
                Else
                    If CType(dataTable.Rows(0)("SaleBoxes"), Integer) < CType(dataTable.Rows(0)("ShipmentBoxes"), Integer) Then
                        IsAvailable = False
                    End If
                End If
            End If
        End If

        Return IsAvailable
    End Function

    ''' <summary>
    ''' Finds order lines matching the caller's WHERE fragment whose ordered boxes exceed the boxes
    ''' already on shipments outside the given list. Entity is taken from the first row as
    ''' AccountNumber-PONumber-ExternalSequenceNumber, for example "ABC-123-4". Values maps each
    ''' LineId to its DueDate text. The result is Nothing when no line qualifies or when anything
    ''' throws.
    ''' </summary>
    Public Function GetOpcionalOrderLineIdsValidatShipments(ByVal WhereSqlString As String,
                                                     ByVal OrderShipmentIds As String) As MultiValue(Of String)
        Try
            Dim Result As MultiValue(Of String)

            Dim Query As String
            ' WhereSqlString is inserted as-is, unparenthesised and followed by AND. It must be a
            ' complete condition over tblOrders, tblOrderLines and tblCustomers, and a top-level
            ' OR in it groups with the AND clauses by SQL precedence.
            Query = " SELECT tblOrderLines.LineId, tblCustomers.AccountNumber, tblOrders.PONumber, " _
                & "tblOrders.OrderId, tblOrderLines.ExternalSequenceNumber, tblOrders.DueDate " _
                & " FROM tblOrders " _
                    & " INNER JOIN tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId" _
                    & " INNER JOIN  tblCustomers ON tblOrders.CustomerId = tblCustomers.CustomerId " _
                & " WHERE " + WhereSqlString.Trim() _
                & " AND tblOrderLines.Boxes > " _
                & " (SELECT ISNULL(SUM(Boxes),0) FROM tblOrderShipmentLines " _
                & "  WHERE OrderLineId = tblOrderLines.LineId AND OrderShipmentId NOT IN (" & FormatIdList(OrderShipmentIds.ToString()) & "))"

            Dim ResultDT As DataTable = GetDataTable(Query)
            ' With no rows, Result is never assigned, so Nothing is returned.
            If ResultDT.Rows.Count > 0 Then
                Result = New MultiValue(Of String)
                Result.Entity = ResultDT.Rows(0)("AccountNumber").ToString().Trim() + "-" + ResultDT.Rows(0)("PONumber").ToString().Trim() + "-" + ResultDT.Rows(0)("ExternalSequenceNumber").ToString().Trim()
                For Each row As DataRow In ResultDT.Rows
                    ' Values must be a Dictionary(Of String, Object) for the CType to succeed. Add
                    ' throws on a repeated LineId. Either failure ends in the Catch and returns
                    ' Nothing.
                    CType(Result.Values, Dictionary(Of String, Object)).Add(row("LineId").ToString(), row("DueDate").ToString())
                Next
            End If

            Return Result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same check as the optional variant, but it starts from lines already on the listed shipments
    ''' with Boxes &gt; 0. Each line's Boxes must exceed what other shipments hold for its order
    ''' line. A result is only built when exactly one row qualifies. Zero or several rows, or any
    ''' exception, give Nothing.
    ''' </summary>
    Public Function GetOrderLineIdsValidatShipments(ByVal WhereSqlString As String,
                                                     ByVal OrderShipmentIds As String) As MultiValue(Of String)
        Try
            Dim Result As MultiValue(Of String)

            Dim IdList As String = FormatIdList(OrderShipmentIds.ToString())
            Dim Query As String
            Query = " SELECT OrderLineId, CustomerCode, PONumber, OrderId, ExternalSequenceNumber, DueDate " _
                & " FROM qryOrderShipmentLines " _
                & " WHERE " + WhereSqlString.Trim() _
                & " AND Boxes > 0 AND OrderShipmentId IN (" & IdList & ") " _
                & " AND Boxes > (SELECT ISNULL(SUM(Boxes),0) FROM tblOrderShipmentLines " _
                            & " WHERE tblOrderShipmentLines.OrderLineId = qryOrderShipmentLines.OrderLineId " _
                            & " AND OrderShipmentId NOT IN (" & IdList & "))"

            Dim ResultDT As DataTable = GetDataTable(Query)
            ' Because exactly one row is required, the loop below adds a single OrderLineId to
            ' Values.
            If ResultDT.Rows.Count = 1 Then
                Result = New MultiValue(Of String)
                Result.Entity = ResultDT.Rows(0)("CustomerCode").ToString().Trim() + "-" + ResultDT.Rows(0)("PONumber").ToString().Trim() + "-" + ResultDT.Rows(0)("ExternalSequenceNumber").ToString().Trim()
                For Each row As DataRow In ResultDT.Rows
                    CType(Result.Values, Dictionary(Of String, Object)).Add(row("OrderLineId").ToString(), row("DueDate").ToString())
                Next
            End If

            Return Result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a company property value by name, comparing after trimming both sides. It returns
    ''' the trimmed value as a String, or "" when the property is missing or its value is NULL.
    ''' </summary>
    Public Function GetCompanyPropertiValue(Name As String) As Object
        Dim Query As String

        ' TOP 1 has no ORDER BY, so when several values exist for the name, the server decides
        ' which row is returned.
        Query = " SELECT TOP 1 tblCompanyProperties.CompanyPropertyId, tblCompanyProperties.Name, tblCompanyPropertiesValues.Value " _
              & " FROM tblCompanyProperties INNER JOIN " _
              & " tblCompanyPropertiesValues ON tblCompanyProperties.CompanyPropertyId = tblCompanyPropertiesValues.CompanyPropertyId" _
              & " WHERE LTRIM(Name) = '" + Name.Trim().Replace("'", "''") + "'"

        Dim CompanyPropertyValLst As DataTable = GetDataTable(Query)

        Dim result As String

        ' The DBNull check comes before ToString so that a NULL value yields "" rather than a
        ' converted null.
        If CompanyPropertyValLst.Rows.Count > 0 AndAlso Not CompanyPropertyValLst.Rows(0)("Value") Is DBNull.Value Then
            result = CompanyPropertyValLst.Rows(0)("Value").ToString().Trim()
        Else
            result = ""
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns active-box shipments (Boxes &gt; 0) between two dates passed as text. The strings
    ''' get " 00:00" and " 23:59" appended, so they must be in a form SQL Server reads as a date.
    ''' Quotes are doubled.
    ''' </summary>
    Public Function GetOrderShipmentsByDate(ByVal DateFrom As String, ByRef DateTo As String) As DataTable
        Dim Query As String = "SELECT * FROM tblOrderShipments "
        Query += " WHERE ShipmentDate>='" & DateFrom.Trim().Replace("'", "''") & " 00:00'" _
            & " AND ShipmentDate<='" & DateTo.Trim().Replace("'", "''") & " 23:59'"

        Query += " AND Boxes > 0 "

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Returns the real shipment file rows for one shipment. Each row gets Key_despacho, which is
    ''' KeyDes followed by a three-digit row number.
    ''' </summary>
    Public Function GetRealShipmentFile(ByVal OrderShipmentId As Integer) As DataTable
        ' RIGHT('000' + n, 3) pads the row number to three digits, so row 7 becomes "007" and row
        ' 1234 becomes "234". The numbering is ordered by OrderShipmentId, which is the same for
        ' all rows after the WHERE, so the query does not fix which row gets which number.
        Dim Query As String = "SELECT KeyDes + RIGHT('000' + CAST(ROW_NUMBER() OVER (ORDER BY OrderShipmentId) as varchar), 3) AS Key_despacho,* FROM qryRealShipmentFiles "
        Query += " WHERE OrderShipmentId = " & OrderShipmentId.ToString() & " ORDER BY OrderShipmentId "

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Same keyed output as GetRealShipmentFile, taken from the exploded view, with the same
    ''' three-digit numbering.
    ''' </summary>
    Public Function GetRealShipmentFileVariety(ByVal OrderShipmentId As Integer) As DataTable
        Dim Query As String = "SELECT KeyDes + RIGHT('000' + CAST(ROW_NUMBER() OVER (ORDER BY OrderShipmentId) as varchar), 3) AS Key_despacho,* FROM qryRealShipmentFilesExplosion "
        Query += " WHERE OrderShipmentId = " & OrderShipmentId.ToString() & " ORDER BY OrderShipmentId "

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Counts serial number rows shipped between two dates, inclusive from 00:00 to 23:59, that
    ''' already have a master AWB number. The scalar is converted to Integer on return.
    ''' </summary>
    Public Function GetCountShipmentSerialized(ByVal DateFrom As String, ByVal DateTo As String) As Integer
        Dim Query As String = "  SELECT COUNT(*) FROM qryOrderShipmentLinesSerialNumbers "
        Query += " WHERE ShipmentDate BETWEEN '" & DateFrom.Replace("'", "''") + " 00:00' AND '" + DateTo.Replace("'", "''") + " 23:59' "

        Query += " AND MasterAWBNumber IS NOT NULL "

        Return GetScalar(Query)
    End Function

    ''' <summary>
    ''' Returns active shipments with an exact name within a date range. CDate reads the inputs with
    ''' the current culture, and they are rewritten as invariant yyyyMMdd so SQL Server sees an
    ''' unambiguous date.
    ''' </summary>
    Public Function GetOrderShipmentsByDateAndName(ByVal DateFrom As String, ByRef DateTo As String, ByVal Name As String) As DataTable
        Dim Query As String = "SELECT * FROM tblOrderShipments "
        Query += " WHERE Active = 1 AND Name = '" + Name.Replace("'", "''") + "' AND ShipmentDate>='" & CDate(DateFrom).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'" _
            & " AND ShipmentDate<='" & CDate(DateTo).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"

        Return GetDataTable(Query)
    End Function


    ''' <summary>
    ''' Returns the distinct, trimmed PO numbers of one shipment's serialized lines. An empty
    ''' Customer means all customers on the shipment, otherwise the list is filtered by that
    ''' customer.
    ''' </summary>
    Public Function GetPONumbersByCustomer(ByVal OrderShipmentId As Integer, ByVal Customer As String) As List(Of String)
        Dim Result As New List(Of String)
        Dim orderShipment = OrderShipmentId
        Dim Query As String = "SELECT distinct(PONumber) FROM qryOrderShipmentLinesSerialNumbers "
        ' An empty string selects the unfiltered query. The customer is trimmed and its quotes
        ' doubled before use.
        If Customer.ToString() = "" Then
            Query += " WHERE OrderShipmentId = " + orderShipment.ToString()
        Else
            Query += " WHERE Customer = '" + Customer.Trim().Replace("'", "''") + "' AND OrderShipmentId = " + orderShipment.ToString()
        End If

        Dim dt As DataTable = GetDataTable(Query)

        For Each row As DataRow In dt.Rows
            Result.Add(row("PONumber").ToString().Trim())
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Returns the trimmed CODE of a flower family, or "" when the id has no row.
    ''' </summary>
    Private Function GetFlowerFamilyCode(ByVal FlowerFamilyId As Integer) As String
        Dim Query As String = "SELECT * FROM tblFlowerFamilies WHERE FlowerFamilyId = " & FlowerFamilyId.ToString()
        Dim dt As DataTable = GetDataTable(Query)
        Dim Result As String
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Result = dt.Rows(0)("CODE").ToString().Trim()
        Else
            Result = ""
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Returns each distinct PO number, final customer and sales program combination on one
    ''' shipment.
    ''' </summary>
    Public Function GetPONumberAndFinalCustomersByOrderShipmentId(ByVal OrderShipmentId As Integer) As DataTable
        Dim Query As String = ""
        Query = "SELECT DISTINCT PONumber, FinalCustomer, SalesProgram FROM qryOrderShipmentLines WHERE OrderShipmentId = " & OrderShipmentId.ToString()

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Returns the lines of one shipment that have boxes, in the column layout used for the
    ''' shipment order export (Comercia, Sopo, Item, FlorColor, UnidadesCaja, Cajas).
    ''' </summary>
    Public Function GetDTWFShipmentOrder(ByVal OrderShipmentId As Integer) As DataTable
        ' Item left-pads ExternalSequenceNumber to three digits, so 7 becomes "007". From four
        ' digits on, REPLICATE gets a negative count, returns NULL, and Item is NULL. UnidadesCaja
        ' is Bunches for 'BU', StemsPerBunch × Bunches for 'SM' (10 × 12 = 120), and Pack
        ' otherwise. Style 101 formats DueDate as mm/dd/yyyy.
        Dim Query As String = "SELECT LTRIM(CustomerCode) AS Comercia, PONumber AS Sopo, REPLICATE('0', 3 - LEN(ExternalSequenceNumber)) + CAST(ExternalSequenceNumber AS varchar) AS Item, " _
            & " SalesProgram, CONVERT(char(10),DueDate,101) AS DueDate, SUBSTRING(VendorCode, 1, 2) AS FlorColor, CASE WHEN CustomerUnitOfMeasure = 'BU' THEN Bunches " _
            & " WHEN CustomerUnitOfMeasure = 'SM' THEN (StemsPerBunch * Bunches) ELSE Pack END AS UnidadesCaja, Boxes As Cajas" _
            & " FROM qryOrderShipmentLines WHERE Boxes > 0 AND OrderShipmentId = " & OrderShipmentId.ToString()

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Builds the same export layout for an arbitrary list of order lines. It adds the line id,
    ''' name, customer comments and box size code.
    ''' </summary>
    Public Function GetWFShipmentOrders(ByVal OrderLineIds As String) As DataTable
        ' FlorColor takes four characters of VendorCode here, against two in GetDTWFShipmentOrder.
        ' The customer join requires BillToId and CustomerId to equal the same customer, so orders
        ' where they differ are left out. The line ids go through FormatIdList.
        Dim Query As String = " SELECT LTRIM(tblCustomers.AccountNumber) AS Comercia, tblOrders.PONumber AS Sopo, REPLICATE('0', 3 - LEN(tblOrderLines.ExternalSequenceNumber)) " _
            & " + CAST(tblOrderLines.ExternalSequenceNumber AS varchar) AS Item, tblOrders.SalesProgram, CONVERT(char(10), tblOrders.DueDate, 101) AS DueDate, " _
            & " SUBSTRING(tblOrderLines.VendorCode, 1, 4) AS FlorColor, tblOrderLines.Boxes, " _
            & " CASE WHEN CustomerUnitOfMeasure = 'BU' THEN convert(int,Bunches) WHEN CustomerUnitOfMeasure = 'SM' THEN convert(int,(StemsPerBunch * Bunches)) " _
            & " ELSE convert(int,Pack) END AS UnidadesCaja, tblOrderLines.LineId, tblOrderLines.Name, tblOrderLines.CustomerComments AS Descripcion, " _
            & " tblBoxes.BoxSizeCode " _
            & " FROM tblOrderLines " _
            & " INNER JOIN tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId " _
            & " INNER JOIN tblCustomers ON tblOrders.BillToId = tblCustomers.CustomerId AND tblOrders.CustomerId = tblCustomers.CustomerId " _
            & " INNER JOIN tblBoxes ON tblOrderLines.BoxCode = tblBoxes.BoxCode " _
            & " WHERE LineId IN(" & FormatIdList(OrderLineIds.Trim()) & ") "

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' The parameter is compared with OrderShipmentId. Rows come back sorted by serial number and
    ''' then by item within the serial.
    ''' </summary>
    Public Function GetShipmentSerialNumberOrderBySerialNumberItem(ByVal OrderLineId As Integer) As DataTable
        ' The CTE counts rows per SerialNumber for the shipment. Joining on it keeps every row of
        ' the shipment, and its count column is not selected.
        Dim Query As String = "WITH T AS(SELECT COUNT(*) AS C, SerialNumber FROM qryOrderShipmentLinesSerialNumbers " _
            & " WHERE OrderShipmentId = " & OrderLineId.ToString() & " GROUP BY SerialNumber )" _
            & " SELECT qryOrderShipmentLinesSerialNumbers.SerialNumber,qryOrderShipmentLinesSerialNumbers.SerialNumberItem, qryOrderShipmentLinesSerialNumbers.* " _
            & " FROM qryOrderShipmentLinesSerialNumbers " _
            & " INNER JOIN T ON qryOrderShipmentLinesSerialNumbers.SerialNumber = T.SerialNumber " _
            & " WHERE OrderShipmentId = " & OrderLineId.ToString() & " ORDER BY qryOrderShipmentLinesSerialNumbers.SerialNumber ASC, qryOrderShipmentLinesSerialNumbers.SerialNumberItem ASC"
        Dim dt As DataTable = GetDataTable(Query)
        ' When the query returns nothing, the result comes from GetOrderShipmentLinesSerialNumbers
        ' with the same value instead.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt
        Else
            Return GetOrderShipmentLinesSerialNumbers(OrderLineId)
        End If
    End Function

    ''' <summary>
    ''' Sends a ready-made label script straight to the named printer and passes back PrintLabels'
    ''' True or False. The function has no declared return type, so the result is typed as Object.
    ''' </summary>
    Public Function PrintUsdasLabelFromTV(ByVal PrintName As String, ByVal ScriptUsda As String)
        Return PrintLabels(PrintName, ScriptUsda)
    End Function

#End Region

End Class

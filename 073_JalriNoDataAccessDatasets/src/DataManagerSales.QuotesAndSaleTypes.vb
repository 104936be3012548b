' Matches sales order lines to customer quote lines, and reads quotes, orders awaiting freight
' payment, sale types and credit types. It also lists the differences between a stored order and
' the values about to be saved. Every query is built as SQL text. The list readers pass sort input
' through OrderByClause and comma-separated id filters through IdList, then load rows with
' GetDataTable. The assignment methods open their own connection. For each order line they find
' the newest quote line whose customer, recipe, box, pack and rounded delivered price match, write
' its id to the order line and stamp the quote line's LastDateAssigned. FillOrderChanges reads the
' current order and its lines and passes each differing field to AddOrderChange.
Imports System.Data.SqlClient
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Imports JalriNo.Tools
Imports JalriNo.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.Edi.DataAccess
Imports JalriNo.Enums
Imports JalriNo.SupplyChain.DataAccess

Imports GalviNor.Core.Text

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

#Region " Functions "


    ''' <summary>
    ''' Asignar una cotizacion a la aprtida de una orden
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <param name="CustomerId"></param>
    ''' <param name="dtProducts"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AssignQuotesToOrder(ByVal CompanyId As Integer, ByVal CustomerId As Integer, _
                                ByVal dtProducts As DataTable) As Integer
        ' Walks the supplied product rows. For each row with no QuoteLineId yet, it looks for the
        ' newest quote line of the same company and customer that matches recipe, box, pack and
        ' rounded price, then links it. Returns how many order lines were linked. Rows that
        ' already hold a quote are left untouched and not counted.
        Dim dr As DataRow
        Dim strSQL As String
        Dim cnn As SqlConnection = New SqlConnection(strConnectionString)
        Dim cmd As SqlCommand = New SqlCommand
        Dim QuoteLineId As Object
        Dim AssignedLines As Integer = 0

        ' One connection and command serve every lookup and update in the loop; the Finally block
        ' closes them even when a statement throws partway through.
        Try
            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text

            For Each dr In dtProducts.Rows
                ' dtProducts must carry QuoteLineId, RecipeId, BoxCode, PackUnit, Pack, Stems,
                ' Price and LineId columns, or the Item lookups throw.
                If dr.Item("QuoteLineId") Is DBNull.Value Then
                    strSQL = "SELECT TOP 1 LineId "
                    strSQL &= " FROM qryQuoteLines "
                    strSQL &= " WHERE CompanyId = " & CompanyId
                    strSQL &= " AND CustomerId = " & CustomerId
                    strSQL &= " AND RecipeId = " & dr.Item("RecipeId")
                    ' BoxCode is trimmed and its apostrophes doubled, so a code containing a quote
                    ' stays inside one SQL string literal.
                    strSQL &= " AND BoxCode = '" & CType(dr.Item("BoxCode"), String).Trim.Replace("'", "''") & "'"
                    ' PackUnit 0 compares Pack as it stands. PackUnit 1 counts Pack in stems, so
                    ' it is divided by Stems to get the quote's pack: Pack 100 with Stems 10 is
                    ' matched against quotes with Pack 10. Any other PackUnit adds no pack
                    ' condition at all.
                    If dr.Item("PackUnit") = 0 Then
                        strSQL &= " AND Pack = " & dr.Item("Pack")
                    ElseIf dr.Item("PackUnit") = 1 Then
                        strSQL &= " AND Pack = " & dr.Item("Pack") / dr.Item("Stems")
                    End If

                    ' The order price is compared with the quote's FOBPrice plus Freight, both
                    ' rounded to one decimal. With PackUnit 1 the order price is per stem and is
                    ' scaled by Stems: 0.246 × 10 = 2.46, which rounds to 2.5. Any other PackUnit
                    ' adds no price condition.
                    If dr.Item("PackUnit") = 0 Then
                        strSQL &= " AND ROUND(FOBPrice + Freight, 1) = " & Math.Round(dr.Item("Price"), 1)
                    ElseIf dr.Item("PackUnit") = 1 Then
                        strSQL &= " AND ROUND(FOBPrice + Freight, 1) = " & Math.Round(dr.Item("Price") * dr.Item("Stems"), 1)
                    End If
                    ' Newest quote first, so TOP 1 picks the latest matching quote line when
                    ' several qualify.
                    strSQL &= " ORDER BY DateCreated DESC "

                    cmd.CommandText = strSQL
                    ' ExecuteScalar gives Nothing when no quote line matches; that product row is
                    ' then skipped and not counted.
                    QuoteLineId = cmd.ExecuteScalar
                    'Actualizar la cotizacion de la orden
                    If Not QuoteLineId Is Nothing Then
                        ' The order line is updated and counted first, then the quote line's
                        ' LastDateAssigned is stamped. The two statements run separately with no
                        ' transaction, so an exception between them leaves the link written
                        ' without the stamp.
                        strSQL = "UPDATE tblOrderLines SET QuoteLineId = " & QuoteLineId
                        strSQL &= " WHERE LineId = " & dr("LineId")

                        cmd.CommandText = strSQL
                        cmd.ExecuteNonQuery()
                        AssignedLines += 1

                        strSQL = "UPDATE tblQuoteLines SET LastDateAssigned = GETDATE()"
                        strSQL &= " WHERE LineId = " & QuoteLineId

                        cmd.CommandText = strSQL
                        cmd.ExecuteNonQuery()
                    End If
                End If
            Next
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try
        Return AssignedLines
    End Function


    ''' <summary>
    ''' Asignacion automatica de cotizaciones
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <param name="CustomerId"></param>
    ''' <param name="DueDateFrom"></param>
    ''' <param name="DueDateTo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AssignAutomaticQuote(ByVal CompanyId As Integer, ByVal CustomerId As Integer, _
                                         ByVal DueDateFrom As String, ByVal DueDateTo As String) As Integer

        ' Uses the same matching as AssignQuotesToOrder, but reads the candidate order lines
        ' itself. It takes every unquoted line of the company due on or after DueDateFrom, up to
        ' DueDateTo when that is not empty, and for one customer unless CustomerId is -1. Returns
        ' the number of order lines linked.
        Dim dr As DataRow
        Dim strSQL As String
        Dim cnn As SqlConnection = New SqlConnection(strConnectionString)
        Dim da As SqlDataAdapter
        Dim cmd As SqlCommand = New SqlCommand
        Dim QuoteLineId As Object
        Dim dt As DataTable
        Dim AssignedOrderLines As Integer = 0

        Try
            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text

            ' QuoteLineId IS NULL keeps only lines without a quote, so running this again tries
            ' only the lines still pending.
            strSQL = "SELECT * FROM qryOrderLinesAndQuotes WHERE CompanyId = " & CompanyId.ToString
            strSQL &= " AND QuoteLineId IS NULL"
            strSQL &= " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"
            If DueDateTo <> "" Then
                strSQL &= " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"
            End If
            If CustomerId <> -1 Then
                strSQL &= " AND CustomerId = " & CustomerId.ToString
            End If
            strSQL &= " ORDER BY Customer"

            ' The whole candidate set is filled into memory before the loop, so no reader is still
            ' open on the connection while cmd runs its lookups and updates.
            da = New SqlDataAdapter(strSQL, cnn)
            dt = New DataTable
            da.Fill(dt)

            For Each dr In dt.Rows
                strSQL = "SELECT TOP 1 LineId "
                strSQL &= " FROM qryQuoteLines "
                strSQL &= " WHERE CompanyId = " & CompanyId
                ' CustomerId is taken from each row, because the set spans several customers when
                ' CustomerId is -1.
                strSQL &= " AND CustomerId = " & dr("CustomerId")
                strSQL &= " AND RecipeId = " & dr("RecipeId")
                strSQL &= " AND BoxCode = '" & CType(dr.Item("BoxCode"), String).Trim.Replace("'", "''") & "'"
                ' Pack and Price are used as stored, with no PackUnit conversion as
                ' AssignQuotesToOrder does, so a line priced per stem is compared with the quote
                ' at its per-stem price.
                strSQL &= " AND Pack = " & dr.Item("Pack")
                strSQL &= " AND ROUND(FOBPrice + Freight, 1) = " & Math.Round(dr.Item("Price"), 1)
                strSQL &= " ORDER BY DateCreated DESC "
                cmd.CommandText = strSQL
                ' Nothing here means no quote matched; the order line stays pending for a later
                ' run.
                QuoteLineId = cmd.ExecuteScalar
                'Actualizar la cotizacion de la orden
                If Not QuoteLineId Is Nothing Then
                    strSQL = "UPDATE tblOrderLines SET QuoteLineId = " & QuoteLineId
                    strSQL &= " WHERE LineId = " & dr("LineId")
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                    AssignedOrderLines += 1

                    strSQL = "UPDATE tblQuoteLines SET LastDateAssigned = GETDATE()"
                    strSQL &= " WHERE LineId = " & QuoteLineId
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                End If
            Next
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            If da IsNot Nothing Then da.Dispose()
            cnn.Dispose()
        End Try
        Return AssignedOrderLines
    End Function


    ''' <summary>
    ''' Asignar una cotizacion a la aprtida de una orden
    ''' </summary>
    ''' <param name="OrderLines"></param>
    ''' <param name="QuoteLineId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AssignQuote(ByVal OrderLines As String, ByVal QuoteLineId As Integer) As Boolean
        ' Sets or clears the quote of order lines given as a comma-separated id list. QuoteLineId
        ' -1 clears the link on every listed line. Any other value links only those listed lines
        ' whose RecipeId equals the quote line's RecipeId, then stamps the quote line's
        ' LastDateAssigned. Returns True once the statements have run, and False when the quote
        ' line is missing or anything throws.
        Dim dt As DataTable
        Dim strSQL As String
        Dim cnn As SqlConnection = New SqlConnection(strConnectionString)
        Dim cmd As SqlCommand = New SqlCommand
        Dim oldRecipeId As Integer

        Try
            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text

            ' -1 is the clear signal: no recipe check is made and LastDateAssigned is not stamped.
            If QuoteLineId = -1 Then
                'Eliminar la asignacion de la cotizacion
                strSQL = "UPDATE tblOrderLines SET QuoteLineId = NULL"
                ' IdList turns "12, 15" into "12,15". A non-numeric item makes it throw
                ' ArgumentException, which the Catch below turns into False.
                strSQL &= " WHERE LineId IN (" & IdList(OrderLines, "OrderLines") & ")"
            Else
                'Actualizar la cotizacion de la orden
                'Recuperar el receta de la cotizacion
                strSQL = "SELECT RecipeId FROM tblQuoteLines WHERE LineId = " & QuoteLineId.ToString
                dt = GetDataTable(strSQL)
                ' When the quote line does not exist, nothing is changed and the call returns
                ' False.
                If dt.Rows.Count > 0 Then
                    oldRecipeId = dt.Rows(0)("RecipeId")
                    strSQL = "UPDATE tblOrderLines SET QuoteLineId = " & QuoteLineId.ToString
                    ' Because of the RecipeId condition, listed lines of another recipe keep their
                    ' current quote while the statement still succeeds, so True does not mean
                    ' every listed line changed.
                    strSQL &= " WHERE LineId IN (" & IdList(OrderLines, "OrderLines") & ") AND RecipeId = " & oldRecipeId.ToString
                Else
                    dt.Dispose()
                    Return False
                End If
                dt.Dispose()
            End If
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            ' The stamp is written only when a quote is assigned, not when links are cleared.
            If QuoteLineId <> -1 Then
                strSQL = "UPDATE tblQuoteLines SET LastDateAssigned = GETDATE()"
                strSQL &= " WHERE LineId = " & QuoteLineId
                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()
            End If

            Return True
        Catch ex As Exception
            ' Every exception, whether a bad id list or a database error, is reported only as
            ' False, with no detail kept.
            Return False
        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Recupera un lista de las partidas con su cotizacion
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <param name="CustomerId"></param>
    ''' <param name="DueDateFrom"></param>
    ''' <param name="DueDateTo"></param>
    ''' <param name="OnlyPendingProducts"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOrderLinesAndQuotes(ByVal CompanyId As Integer, ByVal CustomerId As Integer, _
                                           ByVal DueDateFrom As String, ByVal DueDateTo As String, _
                                           ByVal OnlyPendingProducts As Boolean, ByVal GroupBy As Boolean, _
                                           ByVal SortBy As String, ByVal SortMode As String) As DataTable

        ' Lists the company's order lines, with their quote data, that are due on or after
        ' DueDateFrom and up to DueDateTo when given. CustomerId -1 means every customer, and
        ' OnlyPendingProducts keeps only lines without a quote.
        Dim dt As DataTable
        Dim strSQL As String

        ' With GroupBy, DISTINCT over customer, recipe, box, pack, price, freight and quote
        ' columns collapses lines that differ only in other columns, such as due date, into one
        ' row. SortBy must then name columns from this list, since SQL Server requires ORDER BY
        ' items to appear in a DISTINCT select list.
        If GroupBy Then
            strSQL = "SELECT DISTINCT CustomerId, Customer, RecipeId, Recipe, BoxCode, Pack, Price, OrderBoxFreight, QuoteLineId, QuoteNumber, FOBPrice, DeliveryPrice"
        Else
            strSQL = "SELECT * "
        End If

        strSQL &= " FROM qryOrderLinesAndQuotes "
        strSQL &= " WHERE CompanyId = " & CompanyId.ToString
        If CustomerId <> -1 Then
            strSQL &= " AND CustomerId = " & CustomerId.ToString
        End If
        strSQL &= " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"
        If DueDateTo <> "" Then
            strSQL &= " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"
        End If
        If OnlyPendingProducts Then
            strSQL &= " AND QuoteLineId IS NULL"
        End If
        ' OrderByClause throws ArgumentException for a malformed SortBy or SortMode before any
        ' query runs.
        strSQL &= OrderByClause(SortBy, SortMode)

        dt = Me.GetDataTable(strSQL)

        Return dt
    End Function


    ''' <summary>
    ''' Devuelve una lista de cotizaciones
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <param name="RecipeId"></param>
    ''' <param name="SortBy"></param>
    ''' <param name="SortMode"></param>
    ''' <returns></returns>
    ''' <remarks>El sql se usa en el weblib</remarks>
    Public Function GetQuoteLines(ByVal CompanyId As Integer, ByVal RecipeId As Integer, _
                                  ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' Returns every quote line of one company and recipe in the requested order; no other
        ' filter applies.
        Dim dt As DataTable
        Dim strSQL As String

        strSQL = "SELECT * "
        strSQL &= " FROM qryQuoteLines"
        strSQL &= " WHERE CompanyId = " & CompanyId.ToString
        strSQL &= " AND RecipeId = " & RecipeId.ToString

        strSQL &= OrderByClause(SortBy, SortMode)
        dt = Me.GetDataTable(strSQL)

        Return dt
    End Function

    ''' <summary>
    ''' Devuelve una lista de cotizaciones
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <param name="ProductId"></param>
    ''' <param name="ProductName"></param>
    ''' <param name="QuoteTypeId"></param>
    ''' <param name="Customers"></param>
    ''' <param name="Seasons"></param>
    ''' <param name="DateCreatedFrom"></param>
    ''' <param name="DateCreatedTo"></param>
    ''' <param name="SortBy"></param>
    ''' <param name="SortMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetQuoteLines(ByVal CompanyId As Integer, ByVal ProductId As Integer, ByVal ProductName As String, _
                                  ByVal QuoteTypeId As Integer, ByVal Customers As String, _
                                  ByVal Seasons As String, ByVal DateCreatedFrom As String, ByVal DateCreatedTo As String, _
                                  ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' Searches quote lines with optional filters. A filter is skipped when it holds its "any"
        ' value: -1 for ProductId and QuoteTypeId, the string "-1" for Customers and Seasons, and
        ' an empty string for ProductName and both dates.
        Dim dt As DataTable
        Dim strSQL As String

        strSQL = "SELECT * "
        strSQL &= " FROM qryQuoteLines"
        strSQL &= " WHERE CompanyId = " & CompanyId.ToString
        If ProductId <> -1 Then
            strSQL &= " AND ProductId = " & ProductId.ToString
        End If
        If ProductName <> "" Then
            ' This is a prefix match: apostrophes become backticks so the name stays inside the
            ' literal, and "Rose" matches every product name starting with Rose.
            strSQL &= " AND ProductName LIKE '" & ProductName.Replace("'", "`").Trim & "%'"
        End If
        If QuoteTypeId <> -1 Then
            strSQL &= " AND QuoteTypeId = " & QuoteTypeId.ToString
        End If
        If Customers <> "-1" Then
            ' Customers and Seasons are comma-separated id lists. IdList throws ArgumentException
            ' when any item is not an integer, and an empty string throws too, because it splits
            ' into one empty item.
            strSQL &= " AND CustomerId IN (" & IdList(Customers, "Customers") & ")"
        End If
        If Seasons <> "-1" Then
            strSQL &= " AND SeasonId IN (" & IdList(Seasons, "Seasons") & ")"
        End If
        If DateCreatedFrom <> "" Then
            ' Appending 00:00 to the From date and 23:59 to the To date widens the bounds from
            ' bare dates to the start and end of those days.
            strSQL &= " AND DateCreated >= '" & Replace(DateCreatedFrom, "'", "''") & " 00:00'"
        End If
        If DateCreatedTo <> "" Then
            strSQL &= " AND DateCreated <= '" & Replace(DateCreatedTo, "'", "''") & " 23:59'"
        End If

        strSQL &= OrderByClause(SortBy, SortMode)
        dt = Me.GetDataTable(strSQL)

        Return dt
    End Function


    ''' <summary>
    ''' Devuelve los datos de las ordenes y su concentrado de cargos de flete
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <param name="CustomerId"></param>
    ''' <param name="CarrierId"></param>
    ''' <param name="DueDateFrom"></param>
    ''' <param name="DueDateTo"></param>
    ''' <param name="FreightPendingOnly">Parametro para indicar que solo deben devolverse los que estan pendientes de pagar el flete</param>
    ''' <returns></returns>
    ''' <remarks>El parametro FreightPendingOnly solo puede ser -1 o 0 pues siempre quiere decir que el flete no ha sido pagado</remarks>
    Public Function GetOrdersAndFreightToPay(ByVal CompanyId As Integer, ByVal CustomerId As Integer, ByVal CarrierId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal FreightPendingOnly As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' Returns released orders of the company due on or after DueDateFrom, and up to DueDateTo
        ' when given. FreightPendingOnly -1 keeps only orders with no FreightPaymentDate; any
        ' other value, 0 included, leaves payment state unfiltered. CustomerId and CarrierId of -1
        ' mean all.
        Dim strSQL As String

        strSQL = "SELECT * FROM qryOrders"
        strSQL &= " WHERE CompanyId = " & CompanyId.ToString
        strSQL &= " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"
        strSQL &= " AND Released = 1"
        If DueDateTo <> "" Then
            strSQL &= " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"
        End If
        If FreightPendingOnly = -1 Then
            strSQL &= " AND FreightPaymentDate IS NULL"
        End If
        If CustomerId <> -1 Then
            strSQL &= " AND CustomerId = " & CustomerId.ToString
        End If
        If CarrierId <> -1 Then
            strSQL &= " AND CarrierId = " & CarrierId.ToString
        End If

        strSQL &= OrderByClause(SortBy, SortMode)
        Return Me.GetDataTable(strSQL)
    End Function


    ''' <summary>
    ''' Llena los datos del ordenes
    ''' </summary>
    ''' <param name="OrderId"></param>
    ''' <param name="CustomerId"></param>
    ''' <param name="CarrierId"></param>
    ''' <param name="SaleType"></param>
    ''' <param name="DueDate"></param>
    ''' <param name="PONumber"></param>
    ''' <param name="CutoffTime"></param>
    ''' <param name="Customer"></param>
    ''' <param name="Carrier"></param>
    ''' <param name="Released"></param>
    ''' <param name="dtProducts"></param>
    ''' <param name="arrOrderChanges"></param>
    ''' <remarks></remarks>
    Private Sub FillOrderChanges(ByVal OrderId As Integer, ByVal CustomerId As Integer, ByVal CarrierId As Integer, _
                                 ByVal SaleType As String, ByVal DueDate As String, ByVal PONumber As String, _
                                 ByVal CutoffTime As String, ByVal Customer As String, ByVal Carrier As String, _
                                 ByVal Released As Boolean, ByVal dtProducts As DataTable, ByRef arrOrderChanges As DataManagerProcurement.OrderChanges())

        ' Compares an order as stored with the values about to be saved. For each header field and
        ' line field that differs, it appends an entry to arrOrderChanges through AddOrderChange.
        ' Header entries use an empty key; line entries use a key built from the product code and
        ' the recipe. It only reads; nothing is written to the database.
        Dim dt As DataTable
        Dim CurrentCustomerId As Integer
        Dim CurrentCustomer As String
        Dim CurrentCarrierId As Integer
        Dim CurrentCarrier As String
        Dim CurrentPONumber As String
        Dim CurrentDueDate As Date
        Dim CurrentCutoffTime As String
        Dim CurrentSaleType As String
        Dim CurrentReleased As Boolean
        Dim NewDueDate As Date

        Dim strSQL As String

        strSQL = "SELECT tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate,"
        strSQL &= " tblOrders.CarrierId, tblOrders.CutoffTime,"
        strSQL &= " tblCarriers.ShortName AS Carrier, tblOrders.Released,"
        strSQL &= " qryCustomers.Name AS Customer, tblOrders.SaleTypeId, tblSaleTypes.Name AS SaleType"
        strSQL &= " FROM tblOrders INNER JOIN"
        strSQL &= " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        strSQL &= " tblSaleTypes ON tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId LEFT OUTER JOIN"
        strSQL &= " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
        strSQL &= " WHERE tblOrders.OrderId = " & OrderId.ToString

        dt = GetDataTable(strSQL)

        ' The order must exist, since an empty result throws at Rows(0). Customer, PONumber and
        ' CutoffTime are cast straight to String, so a NULL in any of them throws. Carrier and
        ' SaleType go through ToString, so NULL becomes an empty string.
        CurrentCustomerId = dt.Rows(0)("CustomerId")
        CurrentCustomer = CType(dt.Rows(0)("Customer"), String).Trim
        ' A missing carrier becomes -1, so a caller that passes -1 for no carrier sees no carrier
        ' change.
        If IsDBNull(dt.Rows(0)("CarrierId")) Then
            CurrentCarrierId = -1
        Else
            CurrentCarrierId = dt.Rows(0)("CarrierId")
        End If
        CurrentCarrier = dt.Rows(0)("Carrier").ToString.Trim
        CurrentPONumber = CType(dt.Rows(0)("PONumber"), String).Trim
        ' The date is sent through ToShortDateString and back to drop the time of day, so only a
        ' change of calendar day is reported; NewDueDate below is cut the same way.
        CurrentDueDate = CType(CType(dt.Rows(0)("DueDate"), DateTime).ToShortDateString, Date)
        CurrentCutoffTime = CType(dt.Rows(0)("CutoffTime"), String).Trim
        CurrentSaleType = dt.Rows(0)("SaleType").ToString.Trim
        CurrentReleased = CType(dt.Rows(0)("Released"), Boolean)

        NewDueDate = CType(CDate(DueDate).ToShortDateString, Date)

        ' Customer and carrier are compared by id but recorded with their names.
        If CurrentCustomerId <> CustomerId Then
            AddOrderChange("Customer", CurrentCustomer, Customer, "", arrOrderChanges)
        End If

        If CurrentCarrierId <> CarrierId Then
            AddOrderChange("Carrier", CurrentCarrier, Carrier, "", arrOrderChanges)
        End If

        If CurrentDueDate <> NewDueDate Then
            AddOrderChange("Due Date", CurrentDueDate.ToShortDateString, NewDueDate.ToShortDateString, "", arrOrderChanges)
        End If

        If CurrentPONumber <> PONumber Then
            AddOrderChange("P.O#", CurrentPONumber, PONumber, "", arrOrderChanges)
        End If

        If CurrentCutoffTime <> CutoffTime Then
            AddOrderChange("Cut off Time", CurrentCutoffTime, CutoffTime, "", arrOrderChanges)
        End If

        If CurrentSaleType.Trim <> SaleType.Trim Then
            AddOrderChange("Sale Type", CurrentSaleType.Trim, SaleType.Trim, "", arrOrderChanges)
        End If

        If CurrentReleased <> Released Then
            AddOrderChange("Released", CurrentReleased.ToString, Released.ToString, "", arrOrderChanges)
        End If

        dt.Clear()
        ' Lines are paired by position: row i of the stored lines is compared with row i of
        ' dtProducts. dtProducts must therefore list the same lines in the same order, with at
        ' least as many rows, or Rows(i) throws.
        dt = GetOrderLines(OrderId)

        Dim i As Integer
        Dim key As String
        Dim vFindVal, vNewVal As String

        For i = 0 To (dt.Rows.Count - 1)
            ' The key is the product code, a dash, then RecipeId formatted "#00000": RecipeId 42
            ' becomes 00042, while 123456 stays 123456.
            key = DataManagerProducts.ProductCodes(CInt(dt.Rows(i)("ProductId"))) & "-" & Format(dt.Rows(i)("RecipeId"), "#00000")

            'Name
            vFindVal = FormatValue(dt.Rows(i)("Name"))
            ' Both values pass through FormatValue before comparing, so text fields are compared
            ' in the same form on each side.
            vNewVal = FormatValue(dtProducts.Rows(i)("Name"))
            If vFindVal <> vNewVal Then AddOrderChange("Name", vFindVal, vNewVal, key, arrOrderChanges)

            'Box
            vFindVal = FormatValue(dt.Rows(i)("BoxCode"))
            vNewVal = FormatValue(dtProducts.Rows(i)("BoxCode"))
            If vFindVal <> vNewVal Then AddOrderChange("Box", vFindVal, vNewVal, key, arrOrderChanges)

            'Slot
            vFindVal = FormatValue(dt.Rows(i)("Slot"))
            vNewVal = FormatValue(dtProducts.Rows(i)("Slot"))
            If vFindVal <> vNewVal Then AddOrderChange("Slot", vFindVal, vNewVal, key, arrOrderChanges)

            'UPCName
            vFindVal = FormatValue(dt.Rows(i)("UPCName"))
            vNewVal = FormatValue(dtProducts.Rows(i)("UPCName"))
            If vFindVal <> vNewVal Then
                ' For combo products a changed UPC name is still recorded, but with "..." in place
                ' of the old and new values; UPC, pull date and retail price below follow the same
                ' rule. IsCombo is read from dtProducts, the new values.
                If dtProducts.Rows(i)("IsCombo") = 1 Then
                    AddOrderChange("UPCName", "...", "...", key, arrOrderChanges)
                Else
                    AddOrderChange("UPCName", vFindVal, vNewVal, key, arrOrderChanges)
                End If
            End If

            'UPC
            vFindVal = FormatValue(dt.Rows(i)("UPC"))
            vNewVal = FormatValue(dtProducts.Rows(i)("UPC"))
            If vFindVal <> vNewVal Then
                If dtProducts.Rows(i)("IsCombo") = 1 Then
                    AddOrderChange("UPC", "...", "...", key, arrOrderChanges)
                Else
                    AddOrderChange("UPC", vFindVal, vNewVal, key, arrOrderChanges)
                End If
            End If

            'PullDate
            vFindVal = FormatValue(dt.Rows(i)("PullDate"))
            vNewVal = FormatValue(dtProducts.Rows(i)("PullDate"))
            If vFindVal <> vNewVal Then
                If dtProducts.Rows(i)("IsCombo") = 1 Then
                    AddOrderChange("Pull Date", "...", "...", key, arrOrderChanges)
                Else
                    AddOrderChange("Pull Date", vFindVal, vNewVal, key, arrOrderChanges)
                End If
            End If

            'RetailPrice
            vFindVal = FormatValue(dt.Rows(i)("RetailPrice"))
            vNewVal = FormatValue(dtProducts.Rows(i)("RetailPrice"))
            If vFindVal <> vNewVal Then
                If dtProducts.Rows(i)("IsCombo") = 1 Then
                    AddOrderChange("Retail Price", "...", "...", key, arrOrderChanges)
                Else
                    AddOrderChange("Retail Price", vFindVal, vNewVal, key, arrOrderChanges)
                End If
            End If

            'Boxes
            vFindVal = dt.Rows(i)("Boxes")
            ' Boxes and Pack are converted to strings and compared as text, without FormatValue.
            vNewVal = dtProducts.Rows(i)("Boxes")
            If vFindVal <> vNewVal Then AddOrderChange("Boxes", vFindVal, vNewVal, key, arrOrderChanges)

            'Pack
            vFindVal = dt.Rows(i)("Pack")
            vNewVal = dtProducts.Rows(i)("Pack")
            If vFindVal <> vNewVal Then AddOrderChange("Pack", vFindVal, vNewVal, key, arrOrderChanges)

            'PackUnit
            vFindVal = IIf(dt.Rows(i)("PackUnit") = 0, "Bunches", "Stems")
            ' PackUnit 0 reads as Bunches and any other value as Stems, so a change between two
            ' non-zero units is not reported.
            vNewVal = IIf(dtProducts.Rows(i)("PackUnit") = 0, "Bunches", "Stems")
            If vFindVal <> vNewVal Then AddOrderChange("Pack Unit", vFindVal, vNewVal, key, arrOrderChanges)

            'Price
            vFindVal = Format(dt.Rows(i)("Price"), "0.000")
            ' Prices are compared at three decimals: 1.2344 and 1.2341 both format as 1.234, so no
            ' change is logged.
            vNewVal = Format(dtProducts.Rows(i)("Price"), "0.000")
            If vFindVal <> vNewVal Then AddOrderChange("Price", vFindVal, vNewVal, key, arrOrderChanges)
        Next i

        dt.Dispose()
    End Sub

    ''' <summary>
    ''' Devuelve un datatable con todos los condiciones de pago disponibles
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSaleTypes() As DataTable
        ' Returns every sale type without filter or sort.
        Dim strSQL As String

        strSQL = "SELECT * FROM tblSaleTypes"
        Return Me.GetDataTable(strSQL)
    End Function


    ''' <summary>
    ''' Devuelve un datatable con todos los condiciones de pago disponibles
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSaleTypes(ByVal LocalProduction As Integer, ByVal LocalPurchasing As Integer, ByVal LocalInvoicing As Integer) As DataTable
        ' Each flag filters its column when it is 0 or 1 and is ignored for any other value, such
        ' as -1. bCond records whether WHERE has already been written, so later filters join with
        ' AND. For example, (1, -1, 0) yields WHERE LocalProduction = 1 AND LocalInvoicing = 0,
        ' and three ignored flags return all rows.
        Dim strSQL As String
        Dim bCond As Boolean = False

        strSQL = "SELECT * FROM tblSaleTypes"
        If LocalProduction = 0 Then
            '0 = No
            If Not bCond Then
                strSQL &= " WHERE tblSaleTypes.LocalProduction = 0"
                bCond = True
            Else
                strSQL &= " AND tblSaleTypes.LocalProduction = 0"
            End If
        ElseIf LocalProduction = 1 Then
            '1 = Si
            If Not bCond Then
                strSQL &= " WHERE tblSaleTypes.LocalProduction = 1"
                bCond = True
            Else
                strSQL &= " AND tblSaleTypes.LocalProduction = 1"
            End If
        End If
        If LocalPurchasing = 0 Then
            '0 = No
            If Not bCond Then
                strSQL &= " WHERE tblSaleTypes.LocalPurchasing = 0"
                bCond = True
            Else
                strSQL &= " AND tblSaleTypes.LocalPurchasing = 0"
            End If
        ElseIf LocalPurchasing = 1 Then
            '1 = Si
            If Not bCond Then
                strSQL &= " WHERE tblSaleTypes.LocalPurchasing = 1"
                bCond = True
            Else
                strSQL &= " AND tblSaleTypes.LocalPurchasing = 1"
            End If
        End If
        If LocalInvoicing = 0 Then
            '0 = No
            If Not bCond Then
                strSQL &= " WHERE tblSaleTypes.LocalInvoicing = 0"
                bCond = True
            Else
                strSQL &= " AND tblSaleTypes.LocalInvoicing = 0"
            End If
        ElseIf LocalInvoicing = 1 Then
            '1 = Si
            If Not bCond Then
                strSQL &= " WHERE tblSaleTypes.LocalInvoicing = 1"
                bCond = True
            Else
                strSQL &= " AND tblSaleTypes.LocalInvoicing = 1"
            End If
        End If

        Return Me.GetDataTable(strSQL)
    End Function


    ''' <summary>
    ''' Devuelve el nombre de un tipo de venta
    ''' </summary>
    ''' <param name="SaleTypeId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSaleTypeName(ByVal SaleTypeId As Integer) As String
        ' Returns the sale type's name, or an empty string when no row has that id; database
        ' errors are rethrown to the caller.
        Dim cnn As SqlConnection = New SqlConnection(strConnectionString)
        Dim cmd As SqlCommand = New SqlCommand
        Dim Result As Object

        Try
            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text

            cmd.CommandText = "SELECT Name FROM tblSaleTypes WHERE SaleTypeId = " & SaleTypeId.ToString
            Result = cmd.ExecuteScalar
            If Result = Nothing Then
                Return ""
            Else
                Return Result
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Devuelve los datos del cliente de una orden
    ''' </summary>
    ''' <param name="OrderId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCustomerByOrder(ByVal OrderId As Integer) As DataRow
        ' The subquery finds the order's customer. Nothing is returned unless exactly one customer
        ' row comes back, as when the order does not exist.
        Dim dt As DataTable
        Dim strSQL As String

        strSQL = "SELECT * FROM tblCustomers WHERE CustomerId = "
        strSQL &= " (SELECT CustomerId FROM tblOrders WHERE OrderId = " & OrderId.ToString & ")"
        dt = GetDataTable(strSQL)
        If dt.Rows.Count = 1 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Devuelve un datatable con todos los tipos de creditos disponibles
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCreditTypes() As DataTable
        ' Returns every credit type, sorted by name ascending.
        Dim strSQL As String

        strSQL = "SELECT * FROM tblCreditTypes ORDER BY Name ASC"
        Return Me.GetDataTable(strSQL)
    End Function


    ''' <summary>
    ''' Construye la clausula ORDER BY a partir de nombres de columnas y la direccion
    ''' </summary>
    Private Shared Function OrderByClause(ByVal SortBy As String, ByVal SortMode As String) As String
        ' Accepts one or more comma-separated sort terms. Each is a word or a bracketed name,
        ' optionally dotted as in tblOrders.DueDate or [Due Date], and optionally followed by ASC
        ' or DESC. Anything else, Nothing and an empty string included, throws ArgumentException,
        ' so only text of these shapes reaches the ORDER BY.
        Dim term As String = "(\[[^\]]+\]|\w+)(\.(\[[^\]]+\]|\w+))*(\s+(ASC|DESC))?"
        Dim opts As Global.System.Text.RegularExpressions.RegexOptions = Global.System.Text.RegularExpressions.RegexOptions.IgnoreCase
        If SortBy Is Nothing OrElse Not Global.System.Text.RegularExpressions.Regex.IsMatch(SortBy, "^\s*" & term & "(\s*,\s*" & term & ")*\s*$", opts) Then
            Throw New ArgumentException("Invalid sort expression.", "SortBy")
        End If
        ' SortMode may be Nothing, empty, ASC or DESC, in any letter case.
        If SortMode IsNot Nothing AndAlso Not Global.System.Text.RegularExpressions.Regex.IsMatch(SortMode, "^\s*(ASC|DESC)?\s*$", opts) Then
            Throw New ArgumentException("Invalid sort direction.", "SortMode")
        End If
        ' SortMode is appended after the whole list, so it governs only the last column, unless
        ' that column already carries its own ASC or DESC.
        ' "Customer, DueDate" with DESC sorts Customer ascending and DueDate descending.
        If Global.System.Text.RegularExpressions.Regex.IsMatch(SortBy, "\s(ASC|DESC)\s*$", opts) Then SortMode = ""
        Return " ORDER BY " & SortBy & " " & SortMode
    End Function


    ''' <summary>
    ''' Devuelve una lista de identificadores numericos separados por comas
    ''' </summary>
    Private Shared Function IdList(ByVal Values As String, ByVal ParamName As String) As String
        ' Parses each comma-separated item as an integer in invariant culture and rebuilds the
        ' list, so " 12, +15" becomes "12,15". Nothing, an empty string, a trailing comma or any
        ' non-integer item throws ArgumentException naming ParamName.
        Dim ids As New List(Of String)
        Dim id As Long
        If Values Is Nothing Then Throw New ArgumentException("Invalid list of identifiers.", ParamName)
        For Each item As String In Values.Split(","c)
            If Not Long.TryParse(item.Trim, Global.System.Globalization.NumberStyles.Integer, Global.System.Globalization.CultureInfo.InvariantCulture, id) Then
                Throw New ArgumentException("Invalid list of identifiers.", ParamName)
            End If
            ids.Add(id.ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", ids.ToArray())
    End Function
#End Region

End Class

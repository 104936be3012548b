' Reads invoice lines, invoices and price levels from SQL Server through text queries built by
' string concatenation, and saves a price level together with its sales-program, season and date
' child rows. Text inputs are trimmed and their single quotes doubled before they go into
' literals, and sort columns pass through BuildOrderByClause, which brackets each name part and
' keeps only ASC or DESC. SavePriceLevel owns one connection and transaction. It writes the header
' row first so that a new level has an Id, then hands the same command to the Insert/Update
' helpers so every child write commits or rolls back together. When no row matches, the readers
' return newly constructed entities rather than Nothing.
Imports System.Data.SqlClient
Imports JalriNo
Imports JalriNo.BusinessEntities
Imports JalriNo.Accounting
Imports JalriNo.Accounting.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.DataAccess.Datasets
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.General.DataAccess

Partial Public Class DBManagerAccounting
    Inherits DBManagerCommon

#Region " Methods "


#Region "Invoice Line"


    ''' <summary>
    ''' Returns every column of qryInvoiceLines whose DueDate runs from the start of DateFrom's day
    ''' to 23:59 of DateTo's day, with both dates given as text. A blank ShipToId or CustomerId
    ''' drops that filter, so with both blank every customer and ship-to in the range comes back.
    ''' </summary>
    Public Function GetInvoiceLinesCostAnalisys(ByVal DateFrom As String, ByVal DateTo As String, ByVal ShipToId As String, ByVal CustomerId As String, ByVal SortBy As String, ByVal sortMode As String) As DataTable

        Dim Sql As String = " SELECT * FROM qryInvoiceLines "
        ' Each date is trimmed, its quotes are doubled and a time is appended, so a DateFrom of D
        ' becomes the literal 'D 00:00' and a DateTo of D becomes 'D 23:59'.
        Sql &= " WHERE DueDate >= '" + DateFrom.Trim.Replace("'", "''") + " 00:00' AND DueDate <= '" + DateTo.Trim.Replace("'", "''") + " 23:59'"
        Sql += IIf(ShipToId.Trim = "", "", " AND ShipToId = '" + ShipToId.Trim.Replace("'", "''") + "'")
        Sql += IIf(CustomerId.Trim = "", "", " AND CustomerId = '" + CustomerId.Trim.Replace("'", "''") + "'")
        ' Ordering is appended last so that it follows every WHERE condition.
        Sql &= BuildOrderByClause(SortBy, sortMode)

        Return GetDataTable(Sql)

    End Function


    ''' <summary>
    ''' Builds an ORDER BY fragment from a possibly dotted column name. Each part is trimmed,
    ''' stripped of outer brackets, has any inner ] doubled and is rewrapped in brackets; for
    ''' example, SortBy "q.Name" with SortMode " desc " gives " ORDER BY [q].[Name] DESC". A blank
    ''' SortBy yields an empty string, so no ordering is added.
    ''' </summary>
    Private Function BuildOrderByClause(ByVal SortBy As String, ByVal SortMode As String) As String
        If String.IsNullOrWhiteSpace(SortBy) Then Return ""
        Dim Parts As String() = SortBy.Trim().Split("."c)
        For i As Integer = 0 To Parts.Length - 1
            Parts(i) = "[" & Parts(i).Trim().Trim("["c, "]"c).Replace("]", "]]") & "]"
        Next
        ' SortMode is trimmed here without a null check, so any caller that passes a non-blank
        ' SortBy must also pass a non-null mode.
        Dim Mode As String = SortMode.Trim().ToUpperInvariant()
        ' Any mode other than ASC or DESC, compared without regard to case, is dropped, which
        ' leaves SQL Server's default ascending order.
        If Mode <> "ASC" AndAlso Mode <> "DESC" Then Mode = ""
        Return " ORDER BY " & String.Join(".", Parts) & " " & Mode
    End Function


    Public Function GetInvoiceLineUnitPrice(ByVal OrderLineId As Integer, ByVal BoxesToInvoice As Integer) As Decimal

        Return CDec(0)

    End Function

#End Region

#Region "Price Level"

    ''' <summary>
    ''' Finds the customer's invoice due on the given day, from 00:00 to 23:59, then loads it in
    ''' full through GetInvoice using that row's InvoiceTypeId and Invoice number. When several rows
    ''' match, only the first one returned is used. When none match, a newly constructed Invoice is
    ''' returned, so callers must tell the two cases apart by the invoice's content rather than by
    ''' Nothing.
    ''' </summary>
    Public Function GetInvoiceByOrderId(ByVal ShipmentDate As String, ByVal CustomerId As Integer) As Invoice

        Dim ds As DataTable
        Dim Invoice As New Invoice
        Dim inv As Integer
        Dim InvoiceTypeId As Integer
        Dim Sql As String = ""

        Sql = " SELECT * FROM tblInvoices WHERE CustomerId = " + CustomerId.ToString() + " AND DueDate >= '" + ShipmentDate.Trim.Replace("'", "''") + " 00:00' " _
            + " AND DueDate <= '" + ShipmentDate.Trim.Replace("'", "''") + " 23:59'"
        ds = GetDataTable(Sql)
        If Not ds Is Nothing AndAlso ds.Rows.Count > 0 Then
            InvoiceTypeId = CInt(ds.Rows(0)("InvoiceTypeId"))
            inv = CInt(ds.Rows(0)("Invoice"))
            Invoice = GetInvoice(InvoiceTypeId, inv, Nothing)

        End If
        Return Invoice
    End Function

    ''' <summary>
    ''' Performs the same lookup as GetInvoiceByOrderId with the arguments in the other order: the
    ''' first matching tblInvoices row for the customer on DueDate's day, expanded through
    ''' GetInvoice, or a new Invoice if none matches.
    ''' </summary>
    Public Function GetInvoiceByOrderCustomerDueDate(ByVal CustomerId As Integer, ByVal DueDate As String) As Invoice

        Dim ds As DataTable
        Dim Invoice As New Invoice
        Dim inv As Integer
        Dim InvoiceTypeId As Integer
        Dim Sql As String = ""
        Sql = " SELECT * FROM tblInvoices WHERE DueDate >= '" + DueDate.Trim.Replace("'", "''") + " 00:00' " _
            + " AND DueDate <= '" + DueDate.Trim.Replace("'", "''") + " 23:59' AND CustomerId = " + CustomerId.ToString.Trim
        ds = GetDataTable(Sql)
        If Not ds Is Nothing AndAlso ds.Rows.Count > 0 Then
            InvoiceTypeId = CInt(ds.Rows(0)("InvoiceTypeId"))
            inv = CInt(ds.Rows(0)("Invoice"))
            Invoice = GetInvoice(InvoiceTypeId, inv, Nothing)

        End If
        Return Invoice
    End Function

    ''' <summary>
    ''' Lists all price levels when SearchText is empty, and otherwise those whose Name contains
    ''' SearchText. Only quotes are doubled, so a % or _ in SearchText still acts as a LIKE
    ''' wildcard. Both branches sort through BuildOrderByClause.
    ''' </summary>
    Public Function GetPriceLevelsDataTable(ByVal SearchText As String, ByVal SortBy As String, ByVal SortMode As String)

        Dim Sql As String


        If SearchText = "" Then
            Sql = " SELECT * FROM tblPriceLevels"
            Sql += BuildOrderByClause(SortBy, SortMode)
        Else
            Sql = " SELECT * FROM tblPriceLevels WHERE  "
            Sql += "("
            Sql += " Name LIKE '%" + SearchText.Replace("'", "''") + "%'"
            Sql += ")"
            Sql += BuildOrderByClause(SortBy, SortMode)
        End If


        Return GetDataTable(Sql)

    End Function

    ''' <summary>
    ''' Saves a price level and brings its three child tables into line with its collections, all in
    ''' one transaction on a connection opened here. An Id of -1 marks a new level, which is
    ''' inserted and then gets its Id back; any other Id updates the existing row. Child items
    ''' follow the same -1 rule. On success the passed object is returned with its Id and any new
    ''' child Ids filled in; on any error every statement is rolled back and the exception is
    ''' rethrown.
    ''' </summary>
    Public Function SavePriceLevel(ByVal PriceLevel As PriceLevel) As PriceLevel


        Dim sql As String = ""
        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand


        cn.Open()
        cm.Connection = cn
        ' The transaction is attached to cm, and cm is passed to every helper, so all of their
        ' statements run inside it.
        Dim Transaction As SqlTransaction = cn.BeginTransaction()
        cm.Transaction = Transaction
        cm.CommandType = CommandType.Text


        Try

            If PriceLevel.Id = -1 Then

                sql = "INSERT INTO tblPriceLevels (" & _
                            "Code, "
                sql &= "Name, " & _
                             "DateCreated, " & _
                             "createdBy, SaleProgramApplication, SeasonApplication, DateApplication) " & _
                      "VALUES ("


                sql += FormatSQLString(PriceLevel.Code) + ","
                sql += FormatSQLString(PriceLevel.Name) + ","
                sql &= "GETDATE(),"
                sql += FormatSQLString(PriceLevel.CreatedBy) + ","
                sql += FormatSQLString(PriceLevel.SaleProgramApplication) + ","
                sql += FormatSQLString(PriceLevel.SeasonApplication) + ","

                sql += FormatSQLString(PriceLevel.DateApplication)
                sql &= ")"

                cm.CommandText = sql
                cm.ExecuteNonQuery()

                ' This runs on the same command and connection right after the insert, reads back
                ' the identity value the insert generated and stores it in PriceLevel.Id, which
                ' the child rows below need as their PriceLevelId.
                sql = "SELECT @@IDENTITY"
                cm.CommandText = sql
                PriceLevel.Id = cm.ExecuteScalar

            Else
                ' CreatedBy and DateCreated are set only on insert and are left untouched here.
                sql = " UPDATE tblPriceLevels SET Code = " + FormatSQLString(PriceLevel.Code)
                sql += " ,Name = " + FormatSQLString(PriceLevel.Name)
                sql += " ,SaleProgramApplication = " + FormatSQLString(PriceLevel.SaleProgramApplication)
                sql += " ,SeasonApplication = " + FormatSQLString(PriceLevel.SeasonApplication)
                sql += " ,DateApplication = " + FormatSQLString(PriceLevel.DateApplication)
                sql &= " WHERE PriceLevelId = " & PriceLevel.Id.ToString
                cm.CommandText = sql
                cm.ExecuteNonQuery()
            End If

            Dim PriceLevelSalesProgram As PriceLevelSalesProgram
            Dim SalesProgramIds As String
            ' Child rows are synced as follows. With a non-empty list and the
            ' SaleProgramApplication flag set, items are inserted or updated and the level's other
            ' rows are deleted. With the flag cleared, or with a null or empty list, every
            ' sales-program row of this level is deleted.
            If PriceLevel.PriceLevelSalesPrograms Is Nothing = False AndAlso PriceLevel.PriceLevelSalesPrograms.Count > 0 Then

                If PriceLevel.SaleProgramApplication Then

                    SalesProgramIds = ""
                    For Each PriceLevelSalesProgram In PriceLevel.PriceLevelSalesPrograms
                        ' A new child gets the parent Id only at this point, because for a new
                        ' level that Id was just read back above.
                        If PriceLevelSalesProgram.Id = -1 Then
                            PriceLevelSalesProgram.PriceLevelId = PriceLevel.Id
                            PriceLevelSalesProgram = InsertPriceLevelSalesProgram(PriceLevelSalesProgram, cm)
                        Else
                            UpdatePriceLevelSalesProgram(PriceLevelSalesProgram, cm)
                        End If
                        ' Collects the numeric SalesProgram key of each kept item; for example,
                        ' programs 3 and 5 give "3,5,", which becomes "3,5" once the trailing
                        ' comma is trimmed.
                        SalesProgramIds += CInt(PriceLevelSalesProgram.SalesProgram).ToString + ","
                    Next

                    SalesProgramIds = SalesProgramIds.TrimEnd(",")

                    ' Removes this level's rows whose SalesProgramId is not in the list just
                    ' saved, so NOT IN (3,5) deletes a stored program 7. The list is non-empty in
                    ' this branch, so the IN clause always holds at least one value.
                    sql = " DELETE FROM tblPriceLevelSalesPrograms WHERE PriceLevelId = " + PriceLevel.Id.ToString
                    sql += " AND SalesProgramId NOT IN (" + SalesProgramIds + ")"
                    cm.CommandText = sql
                    cm.ExecuteNonQuery()
                Else 'detele all records
                    sql = " DELETE FROM tblPriceLevelSalesPrograms WHERE PriceLevelId = " + PriceLevel.Id.ToString
                    cm.CommandText = sql
                    cm.ExecuteNonQuery()
                End If 'price level application

            Else

                sql = " DELETE FROM tblPriceLevelSalesPrograms WHERE PriceLevelId = " + PriceLevel.Id.ToString
                cm.CommandText = sql
                cm.ExecuteNonQuery()

            End If


            Dim PriceLevelSeason As PriceLevelSeason
            Dim SeasonIds As String
            ' Seasons follow the same rule, keyed by Season.Id and governed by the
            ' SeasonApplication flag.
            If PriceLevel.PriceLevelSeasons Is Nothing = False AndAlso PriceLevel.PriceLevelSeasons.Count > 0 Then

                If PriceLevel.SeasonApplication Then

                    SeasonIds = ""
                    For Each PriceLevelSeason In PriceLevel.PriceLevelSeasons
                        If PriceLevelSeason.Id = -1 Then
                            PriceLevelSeason.PriceLevelId = PriceLevel.Id
                            PriceLevelSeason = InsertPriceLevelSeason(PriceLevelSeason, cm)
                        Else
                            UpdatePriceLevelSeason(PriceLevelSeason, cm)
                        End If
                        ' Every item must have its Season set, because Season.Id is both written
                        ' to the table and used as the key to keep.
                        SeasonIds += PriceLevelSeason.Season.Id.ToString + ","
                    Next

                    SeasonIds = SeasonIds.TrimEnd(",")

                    sql = " DELETE FROM tblPriceLevelSeasons WHERE PriceLevelId = " + PriceLevel.Id.ToString
                    sql += " AND SeasonId NOT IN (" + SeasonIds + ")"
                    cm.CommandText = sql
                    cm.ExecuteNonQuery()
                Else 'detele all records
                    sql = " DELETE FROM tblPriceLevelSeasons WHERE PriceLevelId = " + PriceLevel.Id.ToString
                    cm.CommandText = sql
                    cm.ExecuteNonQuery()
                End If 'price level application

            Else

                sql = " DELETE FROM tblPriceLevelSeasons WHERE PriceLevelId = " + PriceLevel.Id.ToString
                cm.CommandText = sql
                cm.ExecuteNonQuery()

            End If


            Dim PriceLevelDate As PriceLevelDate
            Dim Dates As String
            ' Dates follow the same rule, keyed by ApplicationDate and governed by the
            ' DateApplication flag.
            If PriceLevel.PriceLevelDates Is Nothing = False AndAlso PriceLevel.PriceLevelDates.Count > 0 Then

                If PriceLevel.DateApplication Then

                    Dates = ""
                    For Each PriceLevelDate In PriceLevel.PriceLevelDates
                        If PriceLevelDate.Id = -1 Then
                            PriceLevelDate.PriceLevelId = PriceLevel.Id
                            PriceLevelDate = InsertPriceLevelDate(PriceLevelDate, cm)
                        Else
                            UpdatePriceLevelDate(PriceLevelDate, cm)
                        End If
                        ' Dates are kept by yyyyMMdd text, so the time part is dropped.
                        Dates += FormatSQLString(PriceLevelDate.ApplicationDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) + ","
                    Next

                    Dates = Dates.TrimEnd(",")

                    sql = " DELETE FROM tblPriceLevelDates WHERE PriceLevelId = " + PriceLevel.Id.ToString
                    ' Removes this level's rows whose stored ApplicationDate matches none of the
                    ' listed date literals.
                    sql += " AND ApplicationDate NOT IN (" + Dates + ")"
                    cm.CommandText = sql
                    cm.ExecuteNonQuery()
                Else 'detele all records
                    sql = " DELETE FROM tblPriceLevelDates WHERE PriceLevelId = " + PriceLevel.Id.ToString
                    cm.CommandText = sql
                    cm.ExecuteNonQuery()
                End If 'price level application

            Else

                sql = " DELETE FROM tblPriceLevelDates WHERE PriceLevelId = " + PriceLevel.Id.ToString
                cm.CommandText = sql
                cm.ExecuteNonQuery()

            End If


            ' The commit happens only after the header and all three child tables are written, and
            ' the Rollback in the handler undoes every one of those writes.
            Transaction.Commit()
        Catch ex As Exception
            Transaction.Rollback()
            Throw ex
        Finally
            ' Runs on both success and failure, closing and disposing the connection, transaction
            ' and command created above.
            cn.Close()
            cn.Dispose()
            Transaction.Dispose()
            cm.Dispose()
        End Try

        Return PriceLevel

    End Function

    ''' <summary>
    ''' Inserts one sales-program link through the caller's command, so it runs inside that
    ''' command's transaction. The row's Id comes from GetNextID for tblPriceLevelSalesPrograms
    ''' rather than from an identity column, and it is set on the item before the insert so the
    ''' returned item carries it.
    ''' </summary>
    Public Function InsertPriceLevelSalesProgram(ByVal PriceLevelSalesProgram As PriceLevelSalesProgram, ByRef Command As SqlClient.SqlCommand) As PriceLevelSalesProgram

        Dim Sql As String = ""

        PriceLevelSalesProgram.Id = GetNextID("tblPriceLevelSalesPrograms", "PriceLevelSalesProgramId", Command)

        Sql = "INSERT INTO tblPriceLevelSalesPrograms (PriceLevelSalesProgramId, "
        Sql += "PriceLevelId, SalesProgramId, DateCreated) VALUES ("

        Sql += FormatSQLString(PriceLevelSalesProgram.Id) + ","
        Sql += FormatSQLString(PriceLevelSalesProgram.PriceLevelId) + ","
        Sql += FormatSQLString(PriceLevelSalesProgram.SalesProgram) + ","
        Sql += "GETDATE()"
        Sql += ")"

        Command.CommandText = Sql
        Command.ExecuteNonQuery()

        Return PriceLevelSalesProgram
    End Function


    ''' <summary>
    ''' Changes only the SalesProgramId of the existing link row identified by the item's own Id;
    ''' the stored PriceLevelId is left as it is.
    ''' </summary>
    Public Function UpdatePriceLevelSalesProgram(ByVal PriceLevelSalesProgram As PriceLevelSalesProgram, ByRef Command As SqlCommand) As PriceLevelSalesProgram

        Dim Sql As String = ""

        Sql = " UPDATE tblPriceLevelSalesPrograms SET SalesProgramId = " + FormatSQLString(PriceLevelSalesProgram.SalesProgram)
        Sql &= " WHERE PriceLevelSalesProgramId = " & PriceLevelSalesProgram.Id.ToString


        Command.CommandText = Sql
        Command.ExecuteNonQuery()

        Return PriceLevelSalesProgram
    End Function

    ''' <summary>
    ''' Follows the same pattern as InsertPriceLevelSalesProgram for tblPriceLevelSeasons, storing
    ''' Season.Id; no creation date is written.
    ''' </summary>
    Public Function InsertPriceLevelSeason(ByVal PriceLevelSeason As PriceLevelSeason, ByRef Command As SqlClient.SqlCommand) As PriceLevelSeason

        Dim Sql As String = ""

        PriceLevelSeason.Id = GetNextID("tblPriceLevelSeasons", "PriceLevelSeasonId", Command)

        Sql = "INSERT INTO tblPriceLevelSeasons (PriceLevelSeasonId, "
        Sql += "PriceLevelId, SeasonId) VALUES ("

        Sql += FormatSQLString(PriceLevelSeason.Id) + ","
        Sql += FormatSQLString(PriceLevelSeason.PriceLevelId) + ","
        Sql += FormatSQLString(PriceLevelSeason.Season.Id)
        Sql += ")"

        Command.CommandText = Sql
        Command.ExecuteNonQuery()

        Return PriceLevelSeason
    End Function


    ''' <summary>
    ''' Rewrites only the SeasonId of the row that has this item's Id.
    ''' </summary>
    Public Function UpdatePriceLevelSeason(ByVal PriceLevelSeason As PriceLevelSeason, ByRef Command As SqlCommand) As PriceLevelSeason

        Dim Sql As String = ""

        Sql = " UPDATE tblPriceLevelSeasons SET SeasonId = " + FormatSQLString(PriceLevelSeason.Season.Id)
        Sql &= " WHERE PriceLevelSeasonId = " & PriceLevelSeason.Id.ToString


        Command.CommandText = Sql
        Command.ExecuteNonQuery()

        Return PriceLevelSeason
    End Function

    ''' <summary>
    ''' Inserts a date row under the Id from GetNextID, passing ApplicationDate to FormatSQLString
    ''' unchanged.
    ''' </summary>
    Public Function InsertPriceLevelDate(ByVal PriceLevelDate As PriceLevelDate, ByRef Command As SqlClient.SqlCommand) As PriceLevelDate

        Dim Sql As String = ""

        PriceLevelDate.Id = GetNextID("tblPriceLevelDates", "PriceLevelDateId", Command)

        Sql = "INSERT INTO tblPriceLevelDates (PriceLevelDateId, "
        Sql += "PriceLevelId, ApplicationDate) VALUES ("

        Sql += FormatSQLString(PriceLevelDate.Id) + ","
        Sql += FormatSQLString(PriceLevelDate.PriceLevelId) + ","
        Sql += FormatSQLString(PriceLevelDate.ApplicationDate)
        Sql += ")"

        Command.CommandText = Sql
        Command.ExecuteNonQuery()

        Return PriceLevelDate
    End Function


    ''' <summary>
    ''' Rewrites only the ApplicationDate of the row that has this item's Id.
    ''' </summary>
    Public Function UpdatePriceLevelDate(ByVal PriceLevelDate As PriceLevelDate, ByRef Command As SqlCommand) As PriceLevelDate

        Dim Sql As String = ""

        Sql = " UPDATE tblPriceLevelDates SET ApplicationDate = " + FormatSQLString(PriceLevelDate.ApplicationDate)
        Sql &= " WHERE PriceLevelDateId= " & PriceLevelDate.Id.ToString


        Command.CommandText = Sql
        Command.ExecuteNonQuery()

        Return PriceLevelDate
    End Function


    ''' <summary>
    ''' Reads one price level by Id through the shared CreateCommand and CloseCommand helpers,
    ''' opening the connection only when it is closed. Each row read replaces the result through
    ''' LoadPriceLevel, so the last row wins, and when nothing matches a new PriceLevel is returned.
    ''' CloseCommand in Finally runs even when the read throws.
    ''' </summary>
    Public Function GetPricelLevel(ByVal PriceLevelId As Integer) As PriceLevel

        Dim PriceLevel As New PriceLevel
        Dim dr As IDataReader = Nothing
        Dim cm As IDbCommand

        Dim Sql As String = " SELECT * FROM tblPriceLevels WHERE PriceLevelId = " + PriceLevelId.ToString.Trim

        cm = Me.CreateCommand(Sql)

        Try

            If cm.Connection.State = ConnectionState.Closed Then cm.Connection.Open()
            dr = cm.ExecuteReader()
            While dr.Read
                PriceLevel = LoadPriceLevel(dr)
            End While

        Catch ex As Exception
            Throw ex
        Finally
            CloseCommand(cm, dr)
        End Try

        Return PriceLevel

    End Function 'GetPricelLevel

#End Region


#End Region

End Class

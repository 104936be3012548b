Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Common
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Enums


Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "SPECIAL ORDERS"

    Public Function SaveSpecialOrder(ByVal SpecialOrder As SpecialOrder) As SpecialOrder
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        ' The caller's object is left untouched; only this clone gets the new Ids and
        ' SpecialOrderNumber, so callers must use the returned order.
        SpecialOrder = SpecialOrder.DeepClone()

        Connection.Open()
        Command.Connection = Connection
        ' One transaction covers the header, every line and the line cleanup, because
        ' SaveSpecialOrderLine reuses this Command and therefore its Transaction.
        Dim Transaction As SqlTransaction = Command.Connection.BeginTransaction()
        Command.Transaction = Transaction
        Try
            ' An Id of -1 marks an order not yet stored, so it takes the INSERT path; any other Id
            ' updates the row with that SpecialOrderId.
            If SpecialOrder.Id = -1 Then
                ' The order number is fetched before the insert and is also copied to the clone,
                ' so the returned order carries the number that was written.
                Dim iSpecialOrderNumber As Integer = GetNextID("tblSpecialOrders", "SpecialOrderNumber")
                Dim Sql As String = ""
                Sql &= " INSERT INTO tblSpecialOrders (SpecialOrderNumber, DeliveryDate, ShipToId," _
                         & "CreatedBy, DateCreated, "
                Sql &= " ContactName, ContactPhone, ContactMobile, Email, Comments, ConfirmationNumber, IsVoid, LabelsPrinted, "
                Sql &= " DateLabelsPrinted, LastDateLabelsPrinted, "
                Sql &= " ReOpenBy, ReOpenDate "
                Sql &= " ) VALUES ( "
                Sql += FormatSQLString(iSpecialOrderNumber) + ", "
                Sql += FormatSQLString(SpecialOrder.DeliveryDate) + ", "
                Sql += FormatSQLString(SpecialOrder.ShipTo.Id) + ", "
                Sql += FormatSQLString(SpecialOrder.CreatedBy) + ", "
                ' The DateCreated column is written from DateModified, both here and in the
                ' UPDATE.
                Sql += FormatSQLString(SpecialOrder.DateModified) + ", "
                Sql += FormatSQLString(SpecialOrder.ContactName) + ", "
                Sql += FormatSQLString(SpecialOrder.ContactPhone) + ", "
                Sql += FormatSQLString(SpecialOrder.ContactMobile) + ", "
                Sql += FormatSQLString(SpecialOrder.Email) + ", "
                Sql += FormatSQLString(SpecialOrder.Comments) + ", "
                Sql += FormatSQLString(SpecialOrder.ConfirmationNumber) + ", "
                Sql += FormatSQLString(SpecialOrder.IsVoid) + ", "
                Sql += FormatSQLString(SpecialOrder.LabelsPrinted) + ", "
                Sql += FormatSQLString(SpecialOrder.DateLabelsPrinted) + ", "
                Sql += FormatSQLString(SpecialOrder.LastDateLabelsPrinted) + ", "
                Sql += FormatSQLString(SpecialOrder.ReOpenBy) + ", "
                Sql += FormatSQLString(SpecialOrder.ReOpenDate) + " "
                Sql &= ")"

                Command.CommandText = Sql
                Command.ExecuteNonQuery()
                ' @@IDENTITY gives the last identity value created on this connection, which here
                ' is the row just inserted.
                Command.CommandText = "SELECT @@IDENTITY"
                SpecialOrder.Id = CInt(Command.ExecuteScalar())
                SpecialOrder.SpecialOrderNumber = iSpecialOrderNumber
            Else
                Command.CommandText = "  UPDATE tblSpecialOrders SET " _
                    + "  SpecialOrderNumber = " + FormatSQLString(SpecialOrder.SpecialOrderNumber) _
                    + ", DeliveryDate = " + FormatSQLString(SpecialOrder.DeliveryDate) _
                    + ", ShipToId = " + FormatSQLString(SpecialOrder.ShipTo.Id) _
                    + ", CreatedBy = " + FormatSQLString(SpecialOrder.CreatedBy) _
                    + ", DateCreated = " + FormatSQLString(SpecialOrder.DateModified) _
                    + ", ContactName = " + FormatSQLString(SpecialOrder.ContactName) _
                    + ", ContactPhone = " + FormatSQLString(SpecialOrder.ContactPhone) _
                    + ", ContactMobile = " + FormatSQLString(SpecialOrder.ContactMobile) _
                    + ", Email = " + FormatSQLString(SpecialOrder.Email) _
                    + ", Comments = " + FormatSQLString(SpecialOrder.Comments) _
                    + ", ConfirmationNumber = " + FormatSQLString(SpecialOrder.ConfirmationNumber) _
                    + ", IsVoid = " + FormatSQLString(SpecialOrder.IsVoid) _
                    + ", LabelsPrinted = " + FormatSQLString(SpecialOrder.LabelsPrinted) _
                    + ", DateLabelsPrinted = " + FormatSQLString(SpecialOrder.DateLabelsPrinted) _
                    + ", LastDateLabelsPrinted = " + FormatSQLString(SpecialOrder.LastDateLabelsPrinted) _
                    + ", ReOpenBy = " + FormatSQLString(SpecialOrder.ReOpenBy) _
                    + ", ReOpenDate = " + FormatSQLString(SpecialOrder.ReOpenDate) _
                    + "  WHERE SpecialOrderId = " + SpecialOrder.Id.ToString()
                Command.ExecuteNonQuery()
            End If

            Dim Ids As String = ""
            ' Each line is stamped with the parent Id before saving, so new lines on a new order
            ' point at the freshly generated SpecialOrderId.
            For Each Line As SpecialOrderLine In SpecialOrder.Lines
                Line.SpecialOrderId = SpecialOrder.Id
                ' SaveSpecialOrderLine returns the same object it was given, so the Id it assigns
                ' also lands on the line inside SpecialOrder.Lines.
                Line = SaveSpecialOrderLine(Line, Command)
                Ids &= Line.Id.ToString() & ","
            Next

            ' With no lines, Ids stays empty and the delete is skipped, so an order saved with
            ' zero lines keeps whatever lines it already had in the table.
            If Not String.IsNullOrEmpty(Ids) Then
                ' Drops the trailing comma, for example "5,7," becomes "5,7", and every stored
                ' line of this order except 5 and 7 is then deleted.
                Ids = Ids.Substring(0, Ids.Length - 1)
                Command.CommandText = " DELETE FROM tblSpecialOrderLines WHERE SpecialOrderId = " & SpecialOrder.Id.ToString() & " AND SpecialOrderLineId NOT IN (" & Ids & ")"
                Command.ExecuteNonQuery()
            End If
            Transaction.Commit()
        Catch ex As Exception
            ' Rolling back undoes the header and all line writes together, since they share this
            ' transaction.
            Transaction.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Transaction.Dispose()
            Connection.Dispose()
            Command.Dispose()
        End Try

        ' Only reached after a commit; any failure has already been rethrown above.
        Return SpecialOrder
    End Function

    ''' <summary>
    ''' Runs on the caller's Command and so inside its connection and transaction; the caller must
    ''' have set both, and CommandText is overwritten each call.
    ''' </summary>
    Public Function SaveSpecialOrderLine(ByVal SpecialOrderLine As SpecialOrderLine, ByVal Command As SqlCommand) As SpecialOrderLine
        Try
            If SpecialOrderLine.Id = -1 Then
                Command.CommandText = "INSERT INTO tblSpecialOrderLines (" + _
                            "SpecialOrderId, UPC, Name, Description, ColorId, Units, RetailPrice, UnitPrice, Comments, Pack) VALUES (" _
                            + FormatSQLString(SpecialOrderLine.SpecialOrderId) + ", " _
                            + FormatSQLString(SpecialOrderLine.UPC) + ", " _
                            + FormatSQLString(SpecialOrderLine.Name) + ", " _
                            + FormatSQLString(SpecialOrderLine.Description) + ", " _
                            + FormatSQLString(SpecialOrderLine.ColorId.Id) + ", " _
                            + FormatSQLString(SpecialOrderLine.Units) + ", " _
                            + FormatSQLString(SpecialOrderLine.FinalPrice) + ", " _
                            + FormatSQLString(SpecialOrderLine.UnitPrice) + ", " _
                            + FormatSQLString(SpecialOrderLine.Comments) + ", " _
                            + FormatSQLString(SpecialOrderLine.Pack) + ")"

                Command.ExecuteNonQuery()
                Command.CommandText = "SELECT @@IDENTITY"
                ' The new identity is stored on the passed line, which is also the object
                ' returned.
                SpecialOrderLine.Id = CInt(Command.ExecuteScalar())
            Else
                Command.CommandText = "UPDATE tblSpecialOrderLines SET " +
                            "  SpecialOrderId = " + FormatSQLString(SpecialOrderLine.SpecialOrderId) _
                            + ", UPC = " + FormatSQLString(SpecialOrderLine.UPC) _
                            + ", Name = " + FormatSQLString(SpecialOrderLine.Name) _
                            + ", Description = " + FormatSQLString(SpecialOrderLine.Description) _
                            + ", ColorId = " + FormatSQLString(SpecialOrderLine.ColorId.Id) _
                            + ", Units = " + FormatSQLString(SpecialOrderLine.Units) _
                            + ", RetailPrice = " + FormatSQLString(SpecialOrderLine.FinalPrice) _
                            + ", UnitPrice = " + FormatSQLString(SpecialOrderLine.UnitPrice) _
                            + ", Comments = " + FormatSQLString(SpecialOrderLine.Comments) _
                            + ", Pack = " + FormatSQLString(SpecialOrderLine.Pack) _
                            + " WHERE SpecialOrderLineId = " + SpecialOrderLine.Id.ToString()

                Command.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Throw ex
        Finally

        End Try

        Return SpecialOrderLine
    End Function

    Public Function GetSpecialOrders(ByVal SearchParam As SearchSpecialOrdersParam) As List(Of SpecialOrder)
        Dim SpecialOrders As New List(Of SpecialOrder)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim DR As SqlDataReader = Nothing
        Connection.Open()
        Command.Connection = Connection
        ' BETWEEN includes both ends, so orders due exactly on DateFrom or DateTo are returned.
        Command.CommandText = " SELECT * FROM tblSpecialOrders " & _
                " WHERE DeliveryDate BETWEEN @DateFrom AND @DateTo "
        Command.Parameters.AddWithValue("@DateFrom", SearchParam.DateFrom)
        Command.Parameters.AddWithValue("@DateTo", SearchParam.DateTo)

        If Not String.IsNullOrEmpty(SearchParam.SearchText) Then
            Dim iSearchText As Integer
            ' Numeric text is also matched as a substring of SpecialOrderNumber, for example "12"
            ' finds orders 120 and 312; other text searches only contact and customer names.
            Dim isNumber As Boolean = Integer.TryParse(SearchParam.SearchText, iSearchText)

            Command.CommandText += " AND (" _
                + IIf(isNumber, " SpecialOrderNumber LIKE '%" & Integer.Parse(iSearchText).ToString() & "%' OR ", "") _
                + " ContactName LIKE @SearchText OR " _
                + " ShipToId IN (" _
                    + "SELECT CustomerId FROM tblCustomers WHERE Name LIKE @SearchText" _
                + "))" _
                + ""
            ' The trimmed text is wrapped in % on both sides, so ContactName and customer Name
            ' match it anywhere in the value.
            Command.Parameters.AddWithValue("@SearchText", "%" & SearchParam.SearchText.Trim() & "%")
        End If
        ' Convert.ToString turns Nothing into "", so a missing sort mode leaves no direction
        ' keyword and SQL Server sorts ascending.
        Dim SortMode As String = Convert.ToString(SearchParam.SortMode).Trim().ToUpperInvariant()
        ' Only ASC or DESC, in any case, reach the query; any other value is dropped.
        If SortMode <> "ASC" AndAlso SortMode <> "DESC" Then SortMode = ""
        ' The column name is bracket-quoted by QuoteSortColumn, while SortMode is limited to the
        ' two keywords above.
        Command.CommandText &= " ORDER BY " & QuoteSortColumn(Convert.ToString(SearchParam.SortBy)) & " " & SortMode & " "

        Try
            DR = Command.ExecuteReader()

            While DR.Read()
                SpecialOrders.Add(LoadSpecialOrder(DR))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            ' Because of the colon, Close and Dispose run only when the reader exists and is still
            ' open.
            If DR IsNot Nothing AndAlso Not DR.IsClosed Then DR.Close() : DR.Dispose()
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return SpecialOrders
    End Function

    ''' <summary>
    ''' Quotes each dot-separated part of a column name as an identifier, for example
    ''' "o.[DeliveryDate]" becomes "[o].[DeliveryDate]".
    ''' </summary>
    Private Shared Function QuoteSortColumn(ByVal SortBy As String) As String
        Using Builder As New SqlCommandBuilder()
            Dim Parts As String() = SortBy.Trim().Split("."c)
            For i As Integer = 0 To Parts.Length - 1
                ' Leading "[" and trailing "]" are stripped first so an already bracketed part is
                ' not quoted twice; QuoteIdentifier then wraps the part in brackets and doubles
                ' any "]" inside it.
                Parts(i) = Builder.QuoteIdentifier(Parts(i).Trim().TrimStart("["c).TrimEnd("]"c))
            Next
            ' The quoted parts are rejoined with dots, keeping the same number of parts as the
            ' input.
            Return String.Join(".", Parts)
        End Using
    End Function

#End Region

End Class

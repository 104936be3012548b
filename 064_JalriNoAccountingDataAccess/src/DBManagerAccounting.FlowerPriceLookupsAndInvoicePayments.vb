Imports System.Data.Sql
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Accounting.BusinessEntities


Partial Public Class DBManagerAccounting
    Inherits DBManagerCommon

    ''' <summary>
    ''' Reads flower price-level costs and writes invoice and payment records to the accounting
    ''' database. The three list lookups build SQL text from integer ids and open their own
    ''' connection. Each turns matching tblFlowersPriceLevels rows into FlowerPriceLevelCost objects
    ''' through LoadFlowerPriceLevelsCost, then closes the reader, command and connection in
    ''' Finally. GetFlowerPriceLevel and the component lookup get a single price from the database
    ''' function dbo.GetFlowerPriceLevel through GetScalar. Each save call runs in one transaction:
    ''' it inserts or updates the header row, then passes the same transaction-bound command to
    ''' SaveInvoiceLinesAndPayments for the lines, and commits only after both succeed.
    ''' </summary>
    Public Function GetFlowersPriceLevelsByPriceLevel(ByVal PriceLevel As Integer) As List(Of FlowerPriceLevelCost)
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader = Nothing
        Dim lst As New List(Of FlowerPriceLevelCost)


        Dim str As String
        ' PriceLevel is an Integer, so its text is only digits and an optional minus sign; every
        ' row for that level becomes one list item, and an unknown level gives an empty list.
        str = "SELECT * FROM tblFlowersPriceLevels WHERE PriceLevelId = " & PriceLevel.ToString()
        cnn.Open()

        Try
            cmd.Connection = cnn
            cmd.CommandText = str
            dr = cmd.ExecuteReader

            'loads the list with all the required attributes
            While dr.Read()
                lst.Add(LoadFlowerPriceLevelsCost(dr))
            End While

        Catch ex As System.Exception
            Throw ex
        Finally
            ' dr stays Nothing when ExecuteReader fails, so this check keeps the cleanup from
            ' raising a null reference over the original error.
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                End If
            End If
            cmd.Dispose()
            cnn.Close()
            cnn.Dispose()
        End Try

        Return lst
    End Function

    ''' <summary>
    ''' Returns the price that dbo.GetFlowerPriceLevel computes for the type, grade, color, variety
    ''' and price level ids, passed in that order; when the function yields no value or NULL, the
    ''' result is 0, so a missing price and a zero price look the same.
    ''' </summary>
    Public Function GetFlowerPriceLevel(ByVal FlowerTypeId As Integer, ByVal FlowerGradeId As Integer, _
                                        ByVal FlowerColorId As Integer, ByVal FlowerVarietyId As Integer, _
                                        ByVal PriceLevelId As Integer) As Decimal

        Dim user As Object = Me.GetScalar("SELECT [dbo].[GetFlowerPriceLevel](" & FlowerTypeId.ToString.Trim() & "," & FlowerGradeId.ToString() & "," & FlowerColorId.ToString() & "," & FlowerVarietyId.ToString() & "," & PriceLevelId.ToString() & ")")
        If user Is Nothing Then Return 0
        If user Is DBNull.Value Then Return 0

        ' The Object scalar is converted to text and parsed, so a non-numeric result would throw a
        ' FormatException here.
        Return Decimal.Parse(user)

    End Function

    ''' <summary>
    ''' Collects one price-level row per distinct flower component of a product box. The explosion
    ''' query first lists the unique type, color, grade and variety combinations for that
    ''' ProductBoxId, then each combination is looked up at the given price level; combinations with
    ''' no matching row are skipped, so the list can be shorter than the combination count.
    ''' </summary>
    Public Function GetFlowersPriceLevelsByRecipeId(ByVal RecipeId As Integer, ByVal PriceLevelId As Integer) As List(Of FlowerPriceLevelCost)
        Dim dt As New DataTable
        Dim str As String
        str = "SELECT DISTINCT TypeId, ColorId, GradeId, varietyId FROM qryProductBoxesExplosion WHERE ProductBoxId = " & RecipeId.ToString()

        ' The component table is fully loaded before this method's own connection opens, so the
        ' lookup loop below never competes with it for a reader.
        dt = GetDataTable(str)

        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader = Nothing
        Dim lst As New List(Of FlowerPriceLevelCost)


        cnn.Open()

        Try
            cmd.Connection = cnn

            For Each row As DataRow In dt.Rows


                str = "SELECT * FROM tblFlowersPriceLevels WHERE FlowerTypeId = " & row.Item("TypeId").ToString() & _
                                  " AND FlowerGradeId = " & row.Item("GradeId").ToString() & _
                                  " AND FlowerColorId = " & row.Item("ColorId").ToString()

                ' A variety of -1 marks a component with no variety, and SQL equality never
                ' matches NULL, so those rows need IS NULL; for example type 3, grade 2, color 5
                ' and variety -1 produce a query ending in "FlowerVarietyId IS NULL  AND
                ' PriceLevelId = ...".
                If CType(row.Item("VarietyId"), Integer) = -1 Then
                    str &= " AND FlowerVarietyId IS NULL "
                Else
                    str &= " AND FlowerVarietyId = " & row.Item("VarietyId").ToString()
                End If

                str &= " AND PriceLevelId = " & PriceLevelId.ToString()

                cmd.CommandText = str
                dr = cmd.ExecuteReader

                'loads the list with all the required attributes
                If dr.Read() Then
                    lst.Add(LoadFlowerPriceLevelsCost(dr))
                End If

                ' The reader has to be closed before the next ExecuteReader, because the
                ' connection allows only one open reader unless multiple active result sets are
                ' enabled in the connection string.
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then
                        dr.Close()
                    End If
                End If
            Next


        Catch ex As System.Exception
            Throw ex
        Finally
            ' After a normal loop the last reader is already closed, so this matters only when an
            ' exception leaves one open.
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                End If
            End If
            cmd.Dispose()
            cnn.Close()
            cnn.Dispose()
        End Try

        Return lst
    End Function


    ''' <summary>
    ''' Looks up price rows for parallel lists in which position i of each list describes one
    ''' component. FlowerTypeIds drives the loop, so the grade, color and variety lists need at
    ''' least as many items, or indexing throws ArgumentOutOfRangeException. Each row found has the
    ''' price of its first PriceLevelCost entry replaced by the database function's result.
    ''' </summary>
    Public Function GetFlowersPriceLevelsByComponents(ByVal FlowerTypeIds As List(Of Integer), _
                                                      ByVal FlowerGradeIds As List(Of Integer), _
                                                      ByVal FlowerColorIds As List(Of Integer), _
                                                      ByVal FlowerVarietyIds As List(Of Integer), _
                                                      ByVal PriceLevelId As Integer) As List(Of FlowerPriceLevelCost)
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader = Nothing
        Dim lst As New List(Of FlowerPriceLevelCost)


        cnn.Open()

        Try
            cmd.Connection = cnn
            ' idx starts at 0 and advances once per type id, which keeps the four lists in step.
            Dim idx As Integer
            For Each FlowerTypeId As Object In FlowerTypeIds
                ' This new instance is kept only until a row is found, when
                ' LoadFlowerPriceLevelsCost's result replaces it.
                Dim flp As New FlowerPriceLevelCost

                Dim FlowerGradeId As Object = FlowerGradeIds(idx)
                Dim FlowerColorId As Object = FlowerColorIds(idx)
                Dim FlowerVarietyId As Object = FlowerVarietyIds(idx)
                Dim str As String

                str = "SELECT * FROM tblFlowersPriceLevels WHERE FlowerTypeId = " & FlowerTypeId.ToString() & _
                                    " AND FlowerGradeId = " & FlowerGradeId.ToString() & _
                                    " AND FlowerColorId = " & FlowerColorId.ToString()

                ' FlowerVarietyId holds a boxed Integer, so this comparison is late-bound; -1
                ' again means no variety.
                If FlowerVarietyId = -1 Then
                    str &= " AND FlowerVarietyId IS NULL "
                Else
                    str &= " AND FlowerVarietyId = " & FlowerVarietyId.ToString()
                End If

                str &= " AND PriceLevelId = " & PriceLevelId.ToString()

                cmd.CommandText = str
                dr = cmd.ExecuteReader

                'loads the list with all the required attributes
                If dr.Read() Then
                    Dim price As Object
                    flp = LoadFlowerPriceLevelsCost(dr)
                    ' The table row supplies the other fields, but the price is fetched again from
                    ' dbo.GetFlowerPriceLevel with the same five ids, so the function's result is
                    ' what the caller gets.
                    price = GetScalar("SELECT [dbo].[GetFlowerPriceLevel](" & FlowerTypeId.ToString().Trim() & "," & FlowerGradeId.ToString() & "," & FlowerColorId.ToString() & "," & FlowerVarietyId.ToString() & "," & PriceLevelId.ToString() & ")")
                    ' Only entry 0 is overwritten, and the raw Object is assigned without the
                    ' Nothing or DBNull to 0 mapping that GetFlowerPriceLevel applies.
                    flp.PriceLevelCost(0).Price = price
                    lst.Add(flp)
                End If

                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then
                        dr.Close()
                    End If
                End If
                idx += 1
            Next

        Catch ex As System.Exception
            Throw ex
        Finally
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                End If
            End If
            cmd.Dispose()
            cnn.Close()
            cnn.Dispose()
        End Try

        Return lst
    End Function


    ''' <summary>
    ''' Saves a batch of invoice or payment headers and their lines in one transaction, so the
    ''' rollback removes every write if any header or line fails. A header with Id -1 is inserted
    ''' and given its new identity, and any other Id updates the row whose PaymentId matches.
    ''' Failures are rethrown after the rollback, so False is never returned.
    ''' </summary>
    Public Function SaveInvoiceAndPayments(ByVal InvoicesAndPayments As List(Of InvoiceAndPayment)) As Boolean
        Dim sql As String = ""
        Dim id As Integer
        Dim Amount As Decimal
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        'opens the connection
        cnn.Open()
        cmd.Connection = cnn

        'starts the transaction
        Dim trans As SqlTransaction = cnn.BeginTransaction
        ' Every command on a connection with a pending local transaction must carry that
        ' transaction, or SqlClient refuses to execute it.
        cmd.Transaction = trans
        cmd.CommandType = Data.CommandType.Text

        Try

            'creates and saves the Invoice and Payments
            For Each Head As InvoiceAndPayment In InvoicesAndPayments

                'creates the head
                Amount = Head.Lines.Sum(Function(x) x.Amount)

                id = Head.Id
                ' -1 marks a header that is not yet in the database.
                If id = -1 Then
                    sql = " INSERT INTO tblInvoicesAndPayments "
                    sql &= " (InvoiceTypeId,Invoice,ReferenceNumber,PaymentDate,Amount,PaymentType,AccountType,Comments,SubTypeId,ReferenceDate)"
                    sql &= "VALUES ("
                    sql += FormatSQLString(Head.InvoiceTypeId) + ","
                    sql += FormatSQLString(Head.Invoice) + ","
                    sql += FormatSQLString(Head.ReferenceNumber) + ","
                    sql += FormatSQLString(Head.PaymentDate) + ","
                    sql += FormatSQLString(Amount) + ","
                    sql += FormatSQLString(Head.PaymentType) + ","
                    sql += FormatSQLString(Head.AccountType) + ","
                    sql += FormatSQLString(Head.Comments) + ","
                    sql += FormatSQLString(Head.SubTypeId) + ","
                    sql += FormatSQLString(Head.ReferenceDate) + ")"


                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                    'saves the id generated
                    sql = "SELECT @@IDENTITY"
                    cmd.CommandText = sql
                    ' @@IDENTITY is the last identity created in this session, including any
                    ' created by triggers, and its numeric result is converted to Integer here.
                    id = cmd.ExecuteScalar()
                    ' Head.Id has to be set before the lines are saved, because
                    ' SaveInvoiceLinesAndPayments receives it as the parent key along with cmd,
                    ' which keeps the lines in this transaction.
                    Head.Id = id

                Else
                    sql = "UPDATE tblInvoicesAndPayments "
                    sql += " SET InvoiceTypeId = " + FormatSQLString(Head.InvoiceTypeId)
                    sql += " ,Invoice = " + FormatSQLString(Head.Invoice)
                    sql += " ,ReferenceNumber = " + FormatSQLString(Head.ReferenceNumber)
                    sql += " ,PaymentDate = " + FormatSQLString(Head.PaymentDate)
                    sql += " ,Amount = " + FormatSQLString(Amount)
                    sql += " ,PaymentType = " + FormatSQLString(Head.PaymentType)
                    sql += " ,AccountType = " + FormatSQLString(Head.AccountType)
                    sql += " ,Comments = " + FormatSQLString(Head.Comments)
                    sql += " ,SubTypeId = " + FormatSQLString(Head.SubTypeId)
                    sql += " ,ReferenceDate = " + FormatSQLString(Head.ReferenceDate)
                    ' PaymentId is the key; if no row matches, the update changes nothing without
                    ' error and the lines are still saved under that Id.
                    sql &= " WHERE PaymentId = " & Head.Id.ToString()

                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                End If

                'Save the lines for the invoice
                Head.Lines = SaveInvoiceLinesAndPayments(Head.Lines, Head.Id, cmd)

            Next

            'ends the transaction
            trans.Commit()
        Catch ex As System.Exception
            'rollbacks the transaction
            trans.Rollback()
            ' The rollback has already run, so the caller gets the exception with nothing from
            ' this batch stored.
            Throw ex
        Finally
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try

        ' Reached only after the commit succeeded.
        Return True

    End Function


    ''' <summary>
    ''' Single-header form of SaveInvoiceAndPayments with the same insert or update rule, the same
    ''' amount derivation and the same transaction handling around header and lines.
    ''' </summary>
    Public Function SaveInvoiceAndPayment(ByVal InvoicesAndPayments As InvoiceAndPayment) As Boolean
        Dim sql As String = ""
        Dim id As Integer
        Dim Head As New InvoiceAndPayment
        Dim Amount As Decimal
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        'opens the connection
        cnn.Open()
        cmd.Connection = cnn

        'starts the transaction
        Dim trans As SqlTransaction = cnn.BeginTransaction
        cmd.Transaction = trans
        cmd.CommandType = Data.CommandType.Text

        Try
                ' The new instance is discarded: Head now refers to the caller's object, so the
                ' caller sees the identity written to Id and the replaced Lines.
                Head = InvoicesAndPayments

                ' As in the batch save, the stored amount comes from the lines and not from any
                ' amount already on the header.
                Amount = Head.Lines.Sum(Function(x) x.Amount)

                id = Head.Id
                If id = -1 Then
                    sql = " INSERT INTO tblInvoicesAndPayments "
                    sql &= " (InvoiceTypeId,Invoice,ReferenceNumber,PaymentDate,Amount,PaymentType,AccountType,Comments,SubTypeId,ReferenceDate)"
                    sql &= "VALUES ("
                    sql += FormatSQLString(Head.InvoiceTypeId) + ","
                    sql += FormatSQLString(Head.Invoice) + ","
                    sql += FormatSQLString(Head.ReferenceNumber) + ","
                    sql += FormatSQLString(Head.PaymentDate) + ","
                    sql += FormatSQLString(Amount) + ","
                    sql += FormatSQLString(Head.PaymentType) + ","
                    sql += FormatSQLString(Head.AccountType) + ","
                    sql += FormatSQLString(Head.Comments) + ","
                    sql += FormatSQLString(Head.SubTypeId) + ","
                    sql += FormatSQLString(Head.ReferenceDate) + ")"

                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                    'saves the id generated
                    sql = "SELECT @@IDENTITY"
                    cmd.CommandText = sql
                    ' The new identity is written back to the header before its lines are saved,
                    ' so the lines get the new key.
                    id = cmd.ExecuteScalar()
                    Head.Id = id

                Else
                    sql = "UPDATE tblInvoicesAndPayments "
                    sql += " SET InvoiceTypeId = " + FormatSQLString(Head.InvoiceTypeId)
                    sql += " ,Invoice = " + FormatSQLString(Head.Invoice)
                    sql += " ,ReferenceNumber = " + FormatSQLString(Head.ReferenceNumber)
                    sql += " ,PaymentDate = " + FormatSQLString(Head.PaymentDate)
                    sql += " ,Amount = " + FormatSQLString(Amount)
                    sql += " ,PaymentType = " + FormatSQLString(Head.PaymentType)
                    sql += " ,AccountType = " + FormatSQLString(Head.AccountType)
                    sql += " ,Comments = " + FormatSQLString(Head.Comments)
                    sql += " ,SubTypeId = " + FormatSQLString(Head.SubTypeId)
                    sql += " ,ReferenceDate = " + FormatSQLString(Head.ReferenceDate)
                    ' The update is keyed on PaymentId; a missing row changes nothing, yet the
                    ' lines below are still saved against this Id.
                    sql &= " WHERE PaymentId = " & Head.Id.ToString()

                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                End If

                'Save the lines for the invoice
                Head.Lines = SaveInvoiceLinesAndPayments(Head.Lines, Head.Id, cmd)

            'ends the transaction
            trans.Commit()
        Catch ex As System.Exception
            'rollbacks the transaction
            trans.Rollback()
            Throw ex
        Finally
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try

        Return True

    End Function


End Class

' Saves and removes flower grade assortments of assorted products in SQL Server, along with their
' options, sales program links and color groups. SQL text is built by string concatenation with
' ids written inline. Each method that takes an optional contextCommand reuses the caller's
' command, and with it the caller's connection and any transaction on it, leaving cleanup to the
' caller. Without one, the method opens its own connection and closes it in Finally. The product
' and color group deletes run in their own transactions and refuse to delete a color group flower
' grade that an assortment option still references. Sentinel ids of -1, or -2 for flower type, are
' written as SQL NULL.
Imports System.Data.SqlClient
Imports System.Data
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Enums

Partial Public Class DBManagerProducts
    Inherits DBManagerCommon

    ''' <summary>
    ''' Inserts one option row, copies the new identity into the option's Id and returns the same
    ''' object. With a contextCommand the insert runs on the caller's connection and any transaction
    ''' set on it, and the command is left open for the caller to clean up.
    ''' </summary>
    Public Function InsertProductFlowerGradeAssortmentOption(ByVal productFlowerGradeAssortmentOption As ProductFlowerGradeAssortmentOption, Optional ByRef contextCommand As SqlCommand = Nothing)
        Dim command As SqlCommand

        ' Reusing the caller's command overwrites its CommandText, so after this call the caller
        ' must set its own text again before executing.
        If Not contextCommand Is Nothing Then
            command = contextCommand
        Else
            command = New SqlCommand
            command.Connection = New SqlConnection(Me.ConnString)
            command.Connection.Open()
        End If

        Try
            command.CommandText = "INSERT INTO tblAssortedProductFlowerGradeAssortmentOptions(AssortedProductFlowerGradeAssortmentId, AssortedProductColorGroupFlowerGradeId, FlowerColorId, FlowerVarietyId, MinValue,MaxValue, DefaultValue, FlowerTypeId) "
            command.CommandText += "VALUES(" & productFlowerGradeAssortmentOption.ProductFlowerGradeAssortmentId.ToString & ","
            ' -1 means the option is not tied to a color group flower grade and becomes NULL; for
            ' example an Id of 15 writes "15," and -1 writes "NULL,".
            command.CommandText += IIf(productFlowerGradeAssortmentOption.AssortedProductFlowerGradeId <> -1, productFlowerGradeAssortmentOption.AssortedProductFlowerGradeId.ToString, "NULL") & ","
            command.CommandText += productFlowerGradeAssortmentOption.FlowerColor.Id.ToString & ","
            command.CommandText += IIf(productFlowerGradeAssortmentOption.FlowerVariety.Id <> -1, productFlowerGradeAssortmentOption.FlowerVariety.Id.ToString, "NULL") & ","
            command.CommandText += productFlowerGradeAssortmentOption.MinValue.ToString & ","
            command.CommandText += productFlowerGradeAssortmentOption.MaxValue.ToString & ","
            command.CommandText += productFlowerGradeAssortmentOption.DefaultValue.ToString & ","
            ' Flower type uses -2 as its no-value marker, unlike the -1 used for the other ids. An
            ' Id of -2 writes NULL, and any other value, including -1, is written as the number
            ' itself.
            command.CommandText += IIf(productFlowerGradeAssortmentOption.FlowerType.Id <> -2, productFlowerGradeAssortmentOption.FlowerType.Id.ToString, "NULL")

            command.CommandText += ")"
            command.ExecuteNonQuery()

            ' @@IDENTITY is run on the same connection right after the insert, so it reads the
            ' last identity generated in that session.
            command.CommandText = "SELECT @@IDENTITY"
            ' ExecuteScalar returns an Object, and VB's implicit conversion turns it into the type
            ' of Id.
            productFlowerGradeAssortmentOption.Id = command.ExecuteScalar
        Catch ex As Exception
            Throw ex
        Finally
            ' Only a command that this method created is closed and disposed. A caller's command
            ' and connection stay open.
            If contextCommand Is Nothing Then
                command.Connection.Close()
                command.Connection.Dispose()
                command.Dispose()
            End If
        End Try

        Return productFlowerGradeAssortmentOption
    End Function

    ''' <summary>
    ''' Updates the assortment header, then replaces its sales program links by deleting them all
    ''' and inserting one for each id in SalesProgramIds. It then saves each option, inserting those
    ''' whose Id is -1 and updating the rest. Options missing from the collection are not deleted
    ''' here.
    ''' </summary>
    Public Function UpdateProductFlowerGradeAssortment(ByVal productFlowerGradeAssortment As ProductFlowerGradeAssortment, Optional ByRef ContextCommand As sqlClient.SqlCommand = Nothing)
        Dim command As SqlCommand

        If Not ContextCommand Is Nothing Then
            command = ContextCommand
        Else
            command = New sqlCommand
            command.Connection = New sqlClient.sqlConnection(Me.ConnString)
            command.Connection.Open()
        End If

        Try
            command.CommandText = "UPDATE tblAssortedProductFlowerGradesAssortments SET "
            ' A blank or whitespace-only box size becomes NULL. Otherwise single quotes are
            ' doubled inside a quoted literal, so O'Neil is written as 'O''Neil'.
            command.CommandText += "BoxSizeCode = " & IIf(String.IsNullOrWhiteSpace(productFlowerGradeAssortment.BoxSizeCode) = False, "'" + Replace(productFlowerGradeAssortment.BoxSizeCode, "'", "''") + "'", "NULL")
            command.CommandText += ", CustomerId = " & IIf(productFlowerGradeAssortment.CustomerId <> -1, productFlowerGradeAssortment.CustomerId.ToString(), "NULL")
            command.CommandText += ", FinalCustomerId = " & IIf(productFlowerGradeAssortment.FinalCustomerId <> -1, productFlowerGradeAssortment.FinalCustomerId.ToString(), "NULL")
            command.CommandText += ", SeasonId = " & IIf(productFlowerGradeAssortment.Season.Id <> -1, productFlowerGradeAssortment.Season.Id.ToString(), "NULL")
            command.CommandText += ", SequenceNumber = " & productFlowerGradeAssortment.SequenceNumber.ToString()

            ' The row must match on assortment id, assorted product and flower grade together. If
            ' no row matches, no error is raised and the link and option steps below still run.
            command.CommandText += " WHERE AssortedProductFlowerGradeAssortmentId = " & productFlowerGradeAssortment.Id.ToString()
            command.CommandText += " AND AssortedProductId = " & productFlowerGradeAssortment.AssortedProductId.ToString
            command.CommandText += " AND FlowerGradeId = " & productFlowerGradeAssortment.FlowerGrade.Id.ToString

            command.ExecuteNonQuery()

            ' The nested calls receive the caller's ContextCommand rather than the local command.
            ' When ContextCommand is Nothing, each nested call opens and closes its own
            ' connection.
            If Not DeleteAssortedFlowerGradesAssortmentsSalesProgram(productFlowerGradeAssortment.Id, ContextCommand) Then
                Throw New Exception("Error deleting sales programs of AssortedProductFlowerGradeAssortment")
            End If
            ' Runs only after the delete above has succeeded, so the links written are those
            ' currently in SalesProgramIds.
            For Each salesProgramId As Integer In productFlowerGradeAssortment.SalesProgramIds
                InsertAssortedFlowerGradesAssortmentsSalesProgram(productFlowerGradeAssortment.Id, salesProgramId, ContextCommand)
            Next

            For Each [option] As ProductFlowerGradeAssortmentOption In productFlowerGradeAssortment.ProductFlowerGradeAssortmentOptions
                ' Id -1 marks an option that has not been stored yet. The insert writes the new
                ' identity into the option, so saving the same object again takes the update path.
                If [option].Id = -1 Then
                    InsertProductFlowerGradeAssortmentOption([option], ContextCommand)
                Else
                    UpdateProductFlowerGradeAssortmentOption([option], ContextCommand)
                End If
            Next
        Catch ex As Exception
            Throw ex
        Finally
            If ContextCommand Is Nothing Then
                command.Connection.Close()
                command.Connection.Dispose()
                command.Dispose()
            End If
        End Try

        Return productFlowerGradeAssortment
    End Function
    ''' <summary>
    ''' Updates one option row matched by both its parent assortment id and its own id, and returns
    ''' the same object. It uses the same NULL sentinels as the insert: -1 for the flower grade and
    ''' variety, and -2 for the flower type.
    ''' </summary>
    Public Function UpdateProductFlowerGradeAssortmentOption(ByVal productFlowerGradeAssortmentOption As ProductFlowerGradeAssortmentOption, Optional ByRef contextCommand As SqlCommand = Nothing)
        Dim command As SqlCommand

        If Not contextCommand Is Nothing Then
            command = contextCommand
        Else
            command = New SqlCommand
            command.Connection = New SqlConnection(Me.ConnString)
            command.Connection.Open()
        End If

        Try
            ' The parent id is set to the same value the WHERE clause matches on, so this update
            ' cannot move an option to a different assortment.
            command.CommandText = "UPDATE tblAssortedProductFlowerGradeAssortmentOptions SET AssortedProductFlowerGradeAssortmentId = " & productFlowerGradeAssortmentOption.ProductFlowerGradeAssortmentId.ToString()


            command.CommandText += ", AssortedProductColorGroupFlowerGradeId = " + IIf(productFlowerGradeAssortmentOption.AssortedProductFlowerGradeId <> -1, productFlowerGradeAssortmentOption.AssortedProductFlowerGradeId.ToString, "NULL")

            command.CommandText += ", FlowerColorId = " & productFlowerGradeAssortmentOption.FlowerColor.Id.ToString

            command.CommandText += ", FlowerTypeId = " + IIf(productFlowerGradeAssortmentOption.FlowerType.Id <> -2, productFlowerGradeAssortmentOption.FlowerType.Id.ToString, "NULL")

            command.CommandText += ", FlowerVarietyId = " + IIf(productFlowerGradeAssortmentOption.FlowerVariety.Id <> -1, productFlowerGradeAssortmentOption.FlowerVariety.Id.ToString, "NULL")


            command.CommandText += ", MinValue = " & productFlowerGradeAssortmentOption.MinValue.ToString & ", "
            command.CommandText += "MaxValue = " & productFlowerGradeAssortmentOption.MaxValue.ToString & ", DefaultValue = " & productFlowerGradeAssortmentOption.DefaultValue.ToString
            ' Both keys must match. An option id that belongs to another assortment updates
            ' nothing and raises no error.
            command.CommandText += " WHERE AssortedProductFlowerGradeAssortmentId = " & productFlowerGradeAssortmentOption.ProductFlowerGradeAssortmentId.ToString() + " And AssortedProductFlowerGradeAssortmentOptionId = " & productFlowerGradeAssortmentOption.Id.ToString()

            command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            If contextCommand Is Nothing Then
                command.Connection.Close()
                command.Connection.Dispose()
                command.Dispose()
            End If
        End Try

        Return productFlowerGradeAssortmentOption
    End Function

    ''' <summary>
    ''' Deletes an assorted product inside one transaction. For each of its color groups, the method
    ''' checks that no assortment option references any of the group's flower grade rows. It then
    ''' deletes the grade rows and the color group, and deletes the product row last. Any exception
    ''' rolls everything back and is replaced by one fixed message, so the original error text does
    ''' not reach the caller.
    ''' </summary>
    Public Function DeleteAssortedProduct(ByVal AssortedProductId As Integer) As Boolean
        Dim Result As Boolean = False

        Dim cn As sqlConnection
        Dim cmd As sqlCommand
        Dim trx As sqlTransaction

        Dim AssortedProductColorGroupsDataTable As New DataTable
        Dim AssortedProductColorGroupId As Integer
        Dim AssortedProductColorGroupsDataTableFlowerGrades As DataTable
        Dim AssortedProductColorGroupsFlowerGradesCount As Integer
        Try

            cn = New sqlConnection(Me.ConnString)
            cmd = New sqlCommand
            cn.Open()
            trx = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = trx

            ' The lookups get cmd so that they can run on the transaction's connection. SqlClient
            ' refuses commands that lack the Transaction while a local transaction is pending on
            ' the connection.
            AssortedProductColorGroupsDataTable = GetAssortedProductColorGroupsDataTable(AssortedProductId, cmd)
            For Each AProductColorGroups As DataRow In AssortedProductColorGroupsDataTable.Rows
                AssortedProductColorGroupId = CInt(AProductColorGroups("AssortedProductColorGroupId"))
                AssortedProductColorGroupsDataTableFlowerGrades = New DataTable
                AssortedProductColorGroupsDataTableFlowerGrades = GetAssortedProductColorGroupsFlowerGradesDataTable(AssortedProductColorGroupId, cmd)
                For Each AProductColorGroupsFlowerGrades As DataRow In AssortedProductColorGroupsDataTableFlowerGrades.Rows
                    Dim AssortedProductColorGroupFlowerGradeId As Integer = CInt(AProductColorGroupsFlowerGrades("AssortedProductColorGroupFlowerGradeId"))
                    AssortedProductColorGroupsFlowerGradesCount = 0
                    ' The same cmd is reused for every count. The flower grade table has already
                    ' been loaded into memory, so overwriting CommandText does not disturb the
                    ' loop.
                    cmd.CommandText = " SELECT COUNT(*) FROM tblAssortedProductFlowerGradeAssortmentOptions WHERE AssortedProductColorGroupFlowerGradeId = " + AssortedProductColorGroupFlowerGradeId.ToString
                    AssortedProductColorGroupsFlowerGradesCount = cmd.ExecuteScalar
                    ' For example, if two options point at a grade row, the count is 2 and the
                    ' exception aborts the whole delete before anything is committed.
                    If (AssortedProductColorGroupsFlowerGradesCount > 0) Then
                        Throw New Exception("Error AssortedProductColorGroup is asocciated with AssortedProductFlowerGradeAssortmentOptions ")
                    End If
                Next
                ' Flower grade rows are removed before their color group row, child before parent.
                cmd.CommandText = " DELETE FROM tblAssortedProductColorGroupsFlowerGrades WHERE AssortedProductColorGroupId = " + AssortedProductColorGroupId.ToString
                cmd.ExecuteNonQuery()

                cmd.CommandText = " DELETE FROM tblAssortedProductColorGroups WHERE AssortedProductColorGroupId = " + AssortedProductColorGroupId.ToString + " AND AssortedProductId = " + AssortedProductId.ToString
                cmd.ExecuteNonQuery()
            Next
            ' The product row goes only after all of its color groups have been removed in this
            ' transaction.
            cmd.CommandText = " DELETE FROM tblAssortedProducts WHERE AssortedProductId = " + AssortedProductId.ToString
            cmd.ExecuteNonQuery()

            Result = True
            trx.Commit()
        Catch ex As Exception
            Result = False
            If Not trx Is Nothing Then trx.Rollback()
            ' Every failure, including the reference check above, reaches the caller with this
            ' same message.
            Throw New Exception("Item Cannot Be Deleted Because Assortment Is Already Defined")
        Finally
            cn.Close()
            cmd.Dispose()
            If Not trx Is Nothing Then trx.Dispose()
            cn.Dispose()
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Deletes a single color group and its flower grade rows in one transaction, after checking
    ''' that no assortment option references any of those grade rows. Unlike DeleteAssortedProduct,
    ''' it rethrows the original exception after the rollback.
    ''' </summary>
    Public Function DeleteAssortedProductColorGroup(ByVal AssortedProductId As Integer, ByVal AssortedProductColorGroupId As Integer) As Boolean
        Dim Result As Boolean = False

        Dim cn As sqlConnection
        Dim cmd As sqlCommand
        Dim trx As sqlTransaction

        Dim AssortedProductColorGroupsCount As Integer
        Dim AssortedProductColorGroupsDataTable As New DataTable
        Try
            cn = New sqlConnection(Me.ConnString)
            cmd = New sqlCommand
            cn.Open()
            trx = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = trx
            ' The flower grade rows are loaded through cmd so that the lookup runs on the
            ' transaction's connection.
            AssortedProductColorGroupsDataTable = GetAssortedProductColorGroupsFlowerGradesDataTable(AssortedProductColorGroupId, cmd)
            For Each AProductColorGroupsFlowerGrades As DataRow In AssortedProductColorGroupsDataTable.Rows
                Dim AssortedProductColorGroupFlowerGradeId As Integer = CInt(AProductColorGroupsFlowerGrades("AssortedProductColorGroupFlowerGradeId"))
                AssortedProductColorGroupsCount = 0
                cmd.CommandText = " SELECT COUNT(*) FROM tblAssortedProductFlowerGradeAssortmentOptions WHERE AssortedProductColorGroupFlowerGradeId = " + AssortedProductColorGroupFlowerGradeId.ToString
                AssortedProductColorGroupsCount = cmd.ExecuteScalar
                If (AssortedProductColorGroupsCount > 0) Then
                    Throw New Exception("Error AssortedProductColorGroup is asocciated with AssortedProductFlowerGradeAssortmentOptions ")
                End If
            Next
            ' Grade rows are matched by color group id alone. The color group delete below also
            ' requires the group to belong to AssortedProductId.
            cmd.CommandText = " DELETE FROM tblAssortedProductColorGroupsFlowerGrades WHERE AssortedProductColorGroupId = " + AssortedProductColorGroupId.ToString
            cmd.ExecuteNonQuery()

            cmd.CommandText = " DELETE FROM tblAssortedProductColorGroups WHERE AssortedProductColorGroupId = " + AssortedProductColorGroupId.ToString + " AND AssortedProductId = " + AssortedProductId.ToString
            cmd.ExecuteNonQuery()


            Result = True
            trx.Commit()
        Catch ex As Exception
            Result = False
            If Not trx Is Nothing Then trx.Rollback()
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
            If Not trx Is Nothing Then trx.Dispose()
            cn.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Deletes an assortment's sales program links, its options and then the header row in one
    ''' transaction. It returns True on commit, and on any failure it rolls back and returns False
    ''' instead of throwing.
    ''' </summary>
    Public Function DeleteProductFlowerGradeAssortment(ByVal AssortedProductFlowerGradeAssortmentId As Integer) As Boolean
        Dim cn As New sqlConnection(Me.ConnString)
        Dim cmd As New sqlCommand
        Dim sqlstring As String
        Dim trx As sqlTransaction
        Try
            cn.Open()
            trx = cn.BeginTransaction

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = trx

            ' The link delete catches its own errors and returns False. A False result stops the
            ' deletes below and rolls the transaction back.
            If Not DeleteAssortedFlowerGradesAssortmentsSalesProgram(AssortedProductFlowerGradeAssortmentId, cmd) Then
                Throw New Exception("Error deleting sales programs of AssortedProductFlowerGradeAssortment")
            End If

            ' Options are deleted before their header row so that no option is left pointing at a
            ' removed assortment.
            sqlstring = "DELETE FROM tblAssortedProductFlowerGradeAssortmentOptions WHERE AssortedProductFlowerGradeAssortmentId = " + AssortedProductFlowerGradeAssortmentId.ToString
            cmd.CommandText = sqlstring
            cmd.ExecuteNonQuery()

            sqlstring = "DELETE FROM tblAssortedProductFlowerGradesAssortments WHERE AssortedProductFlowerGradeAssortmentId = " + AssortedProductFlowerGradeAssortmentId.ToString
            cmd.CommandText = sqlstring
            cmd.ExecuteNonQuery()

            trx.Commit()
            ' Assigning to the function name sets the return value; the function has no explicit
            ' Return.
            DeleteProductFlowerGradeAssortment = True
        Catch ex As Exception
            If Not trx Is Nothing Then trx.Rollback()
            DeleteProductFlowerGradeAssortment = False
        Finally
            cn.Close()
            If Not trx Is Nothing Then trx.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes every sales program link of one assortment. Any exception is swallowed and reported
    ''' as False, so callers must check the result. Both callers in this file turn False into an
    ''' exception.
    ''' </summary>
    Public Function DeleteAssortedFlowerGradesAssortmentsSalesProgram(ByVal AssortedProductFlowerGradeAssortmentId As Integer, Optional ByRef contextCommand As SqlCommand = Nothing) As Boolean
        Dim command As SqlCommand

        If Not contextCommand Is Nothing Then
            command = contextCommand
        Else
            command = New SqlCommand
            command.Connection = New SqlConnection(Me.ConnString)
            command.Connection.Open()
        End If

        Try
            command.CommandText = "DELETE FROM tblAssortedFlowerGradesAssortmentsSalesPrograms "
            command.CommandText += "WHERE AssortedProductFlowerGradeAssortmentId = " & AssortedProductFlowerGradeAssortmentId.ToString

            command.ExecuteNonQuery()
            ' Returns True even when no rows were deleted, so an assortment with no links counts
            ' as success.
            Return True
        Catch
            Return False
        Finally
            If contextCommand Is Nothing Then
                command.Connection.Close()
                command.Connection.Dispose()
                command.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes one option on its own connection with no transaction. It returns False on any error,
    ''' and returns True even if no row matched, since the affected row count is not checked.
    ''' </summary>
    Public Function DeleteProductFlowerGradeAssortmentOption(ByVal AssortedProductFlowerGradeAssortmentId As Integer, ByVal AssortedProductFlowerGradeAssortmentOptionId As Integer) As Boolean
        Dim cn As New sqlConnection(Me.ConnString)
        Dim cmd As New sqlCommand
        Dim sqlstring As String = "DELETE FROM tblAssortedProductFlowerGradeAssortmentOptions WHERE AssortedProductFlowerGradeAssortmentId = " + AssortedProductFlowerGradeAssortmentId.ToString + " AND AssortedProductFlowerGradeAssortmentOptionId = " + AssortedProductFlowerGradeAssortmentOptionId.ToString
        Try
            cn.Open()
            cmd = New System.Data.SqlClient.SqlCommand(sqlstring, cn)
            cmd.ExecuteNonQuery()
            DeleteProductFlowerGradeAssortmentOption = True
        Catch
            DeleteProductFlowerGradeAssortmentOption = False
        Finally
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of the flower grade rows of one color group. The delete methods read
    ''' AssortedProductColorGroupFlowerGradeId from each row. The command is passed on to
    ''' GetDataTable.
    ''' </summary>
    Public Function GetAssortedProductColorGroupsFlowerGradesDataTable(ByVal AssortedProductColorGroupId As Integer, ByRef Command As sqlClient.SqlCommand) As DataTable

        Dim sqlString As String = ""
        sqlString = " SELECT * FROM tblAssortedProductColorGroupsFlowerGrades WHERE AssortedProductColorGroupId = " + AssortedProductColorGroupId.ToString
        Return Me.GetDataTable(sqlString, Command)
    End Function
    ''' <summary>
    ''' Returns the color group rows of one assorted product. DeleteAssortedProduct reads
    ''' AssortedProductColorGroupId from each row.
    ''' </summary>
    Public Function GetAssortedProductColorGroupsDataTable(ByVal AssortedProductId As Integer, ByRef Command As sqlClient.SqlCommand) As DataTable

        Dim sqlString As String = ""
        sqlString = " SELECT * FROM tblAssortedProductColorGroups WHERE AssortedProductId = " + AssortedProductId.ToString
        Return Me.GetDataTable(sqlString, Command)
    End Function
    ''' <summary>
    ''' Builds a Product from the order line behind a production planning order line. It returns
    ''' Nothing when no such line exists.
    ''' </summary>
    Public Function GetProductFromProductionPlanningOrderLine(ByVal ProductionPlanningOrderLineId As Integer) As Product
        Dim result As Product

        Dim cn As New SqlConnection(Me.ConnString)
        Dim cmd As New SqlCommand
        Dim dr As IDataReader = Nothing

        ' VendorCode is aliased as Name, so the loader reads the vendor code under that column
        ' name.
        Dim sqlstring As String = " SELECT dbo.tblOrderLines.RecipeId, dbo.tblOrderLines.VendorCode AS Name, dbo.tblOrderLines.IntegrationCode, dbo.tblOrderLines.BoxCode, dbo.tblOrderLines.Pack, "
        sqlstring += " dbo.tblOrderLines.IsCombo, dbo.tblOrderLines.ProductId, dbo.tblOrderLines.Stems, dbo.tblOrderLines.PackUnit,"
        sqlstring += " dbo.tblProductionPlanningOrderLines.ProductionPlanningOrderLineId"
        sqlstring += " FROM dbo.tblOrderLines INNER JOIN"
        sqlstring += " dbo.tblProductionPlanningOrderLines ON dbo.tblOrderLines.LineId = dbo.tblProductionPlanningOrderLines.OrderLineId"
        sqlstring += " WHERE tblProductionPlanningOrderLines.ProductionPlanningOrderLineId = " + ProductionPlanningOrderLineId.ToString
        cn.Open()
        cmd.Connection = cn
        cmd.CommandText = sqlstring

        Try
            dr = cmd.ExecuteReader()
            ' Only the first row is read. Because the join goes through a single planning line id,
            ' at most one order line is expected.
            If dr.Read Then
                result = LoadProductFromProductionPlanningOrderLine(dr, ProductionPlanningOrderLineId)
            Else
                result = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            'Dispose the reader 
            If Not dr Is Nothing Then
                ' The reader is closed before the connection so that the connection can be closed
                ' and disposed cleanly.
                If Not dr.IsClosed Then dr.Close()
            End If
            'Close the connection 
            cn.Close()
            'Release the used objects 
            cn.Dispose()  'This method also closes the connection
            cmd.Dispose()
        End Try

        Return result

    End Function

End Class

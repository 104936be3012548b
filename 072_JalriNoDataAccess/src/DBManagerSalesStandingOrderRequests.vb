' Saves standing order request lines and their vendor splits through SQL Server MERGE statements,
' and issues request references. InsertOrUpdateRequestLines runs on a command supplied by the
' caller and sends the lines in parameterized batches. It then matches the MERGE output back to
' the in-memory lines to stamp ids, dates and authors, and saves vendors, boxes, change records
' and product snapshots for them. SaveSORequestLineVendors reuses that same command, so it clears
' its parameters and leaves CommandText empty when it is done. UpdateRequestReference asks
' GetNextSORReference for the next value and writes it to both the request and the sales settings
' on a connection of its own, returning failures as suffixed strings where it can.
Imports GalviNor.Core

Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Common.DataAccess
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports System.Xml.Serialization
Imports JalriNo.BusinessEntities.Query
Imports JalriNo.Enums.Attributes

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "StandingOrderRequests"

    ''' <summary>
    ''' SORequestLines must not be Nothing, and an empty list does nothing. user must be a ThinUser
    ''' because its CompleteName is read through DirectCast.
    ''' </summary>
    Public Function InsertOrUpdateRequestLines(SORequestId As Int32, SORequestLines As List(Of StandingOrderRequestLine), Cmd As SqlClient.SqlCommand, user As JalriNo.BusinessEntities.User, RequestVersion As Integer) As List(Of StandingOrderRequestLine)
        If SORequestLines.Count > 0 Then
            Dim dtInsertOrUpdate As New DataTable
            Dim ad As New SqlClient.SqlDataAdapter
            Dim dbMgrVendors As New DBManagerVendors(connectionString)
            ad.SelectCommand = Cmd
            Dim sqlInsertOrUpdate As String = String.Empty
            ' currentCode is used only later, for product snapshots of updated lines.
            Dim currentCode = ExecuteScalar("SELECT Code FROM tblCompanies").ToString()
            Dim dbMgrProduct As New DBManagerProducts(connectionString)

            Dim lineValues As New List(Of Object())
            For Each reqLine As StandingOrderRequestLine In SORequestLines
                ' Only lines already stored (Id other than -1) get a new ModifiedBy here; new
                ' lines get CreatedBy from the user in the MERGE source.
                If (reqLine.Id) <> -1 Then
                    reqLine.ModifiedBy = DirectCast(user, BusinessEntities.ThinUser).CompleteName
                End If
                reqLine.StandingOrderRequestId = SORequestId

                ' Values are in the order of the placeholders {0} to {29} of the SELECT built
                ' below, so adding, removing or moving one shifts every alias after it. The
                ' product type id fills the ProductId column and the product id fills RecipeId.
                ' Lines without a Product send NULL for both ids and the category, and 0 stems.
                lineValues.Add(New Object() {reqLine.Id, SORequestId, If(reqLine.Product IsNot Nothing, CObj(reqLine.Product.ProductType.Id), Nothing), If(reqLine.Product IsNot Nothing, CObj(reqLine.Product.Id), Nothing),
                                If(reqLine.Product IsNot Nothing, CObj(reqLine.Product.ProductCategory.Id), Nothing), reqLine.ExternalSequenceNumber, reqLine.ProductName,
                                reqLine.BoxCode, reqLine.Slot, reqLine.UPCBox.Number, reqLine.UPCBox.PullDate,
                                reqLine.UPCBox.RetailPrice, reqLine.UPCBox.Name, reqLine.UPCBox.PullDateTitle, reqLine.Boxes,
                                reqLine.Pack, If(reqLine.Product IsNot Nothing, CObj(GetStems(reqLine.Product, Cmd)), CObj(0)), reqLine.CostUnit, reqLine.Price, reqLine.Amount, reqLine.DesiredStartDate,
                                reqLine.DefaultVendorId, DirectCast(user, BusinessEntities.ThinUser).CompleteName, reqLine.ModifiedBy,
                                reqLine.FarmComments, reqLine.LineComment, reqLine.CommentsUC,
                                reqLine.CommentsVC, reqLine.ChangeReasonId, reqLine.ChangeTypeId})
            Next

            ' 60 lines of 30 values each give 1,800 parameters per command, which is under SQL
            ' Server's limit of 2,100 parameters in one request.
            Const linesPerStatement As Integer = 60
            For batchStart As Integer = 0 To lineValues.Count - 1 Step linesPerStatement
                ' A fresh list per batch restarts names at @p0. This works because each batch
                ' replaces every parameter on Cmd.
                Dim sqlParameters As New List(Of SqlClient.SqlParameter)
                sqlInsertOrUpdate = String.Empty
                For lineIndex As Integer = batchStart To Math.Min(batchStart + linesPerStatement, lineValues.Count) - 1
                    Dim parameterNames As Object() = lineValues(lineIndex).Select(Function(value) CObj(AddSqlParameter(sqlParameters, value))).ToArray()
                    ' Each line becomes one SELECT row of the CTE T, with the parameter names, not
                    ' the values, spliced into the text.
                    sqlInsertOrUpdate &= String.Format("SELECT {0} AS StandingOrderRequestLineId, {1} AS StandingOrderRequestId, {2} AS ProductId, {3} AS RecipeId, {4} AS ProductCategoryId, {5} AS ItemNumber, {6} AS Name, {7} AS BoxCode, {8} AS Slot, {9} AS UPC,
                                            {10} AS PullDate, {11} AS RetailPrice, {12} AS UPCName, {13} AS PullDateTitle, {14} AS Boxes, {15} AS Pack, {16} AS Stems, {17} AS CostUnit, {18} AS Price, {19} AS Amount, {20} AS DesiredStartDate,
                                            {21} AS DefaultVendorId, {22} AS CreatedBy, {23} AS ModifiedBy, {24} AS FarmComments, {25} AS Comments, {26} AS CommentsUC, {27} AS CommentsVC, {28} AS ChangeReasonId, {29} AS ChangeTypeId  UNION ALL ",
                                parameterNames)
                Next

                ' TrimEnd drops trailing spaces and any of the letters of UNION ALL. It stops at
                ' the d of the ChangeTypeId alias, so only the final UNION ALL is removed.
                sqlInsertOrUpdate = sqlInsertOrUpdate.TrimEnd("UNION ALL".ToCharArray)
                Cmd.Parameters.Clear()
                Cmd.Parameters.AddRange(sqlParameters.ToArray())
                ' A row whose line id matches an existing line of the same request is updated. A
                ' line id of -1 matches nothing, so that line is inserted with CreationDate set to
                ' now and ModificationDate NULL, and its new id comes back in OUTPUT. Nothing is
                ' deleted, so stored lines missing from the list stay in the table.
                Cmd.CommandText = String.Format(";WITH T AS({0})
                                        MERGE tblStandingOrderRequestLines AS Target
                                        USING( 
	                                        SELECT T.StandingOrderRequestLineId, T.StandingOrderRequestId, T.ProductId, T.RecipeId, T.ProductCategoryId, T.ItemNumber, T.Name, T.BoxCode, T.Slot, T.UPC, T.PullDate, T.RetailPrice, T.UPCName, T.PullDateTitle, 
	                                        T.Boxes, T.Pack, T.Stems, T.CostUnit, T.Price, T.Amount, T.DesiredStartDate, T.DefaultVendorId, T.CreatedBy, T.ModifiedBy, T.FarmComments, T.Comments, T.CommentsUC, T.CommentsVC, T.ChangeReasonId, T.ChangeTypeId  FROM T) AS Source ON 
                                            (Target.StandingOrderRequestId = Source.StandingOrderRequestId AND Target.StandingOrderRequestLineId = Source.StandingOrderRequestLineId)
                                        WHEN MATCHED THEN
	                                        UPDATE SET Name = Source.Name, BoxCode = Source.BoxCode, Slot = Source.Slot, UPC = Source.UPC, PullDate = Source.PullDate, RetailPrice = Source.RetailPrice, UPCName = Source.UPCName,
                                                       PullDateTitle = Source.PullDateTitle, Boxes = Source.Boxes, Pack = Source.Pack, Stems = Source.Stems, CostUnit = Source.CostUnit, Price = Source.Price, Amount = Source.Amount,
                                                       DesiredStartDate = Source.DesiredStartDate, DefaultVendorId = Source.DefaultVendorId, ModifiedBy = Source.ModifiedBy, ModificationDate = GETDATE(), 
                                                       FarmComments = Source.FarmComments, Comments = Source.Comments, CommentsUC = Source.CommentsUC, CommentsVC = Source.CommentsVC, ChangeReasonId = Source.ChangeReasonId, ChangeTypeId = Source.ChangeTypeId
                                        WHEN NOT MATCHED  BY TARGET THEN
	                                        INSERT(StandingOrderRequestId, ProductId, RecipeId, ProductCategoryId, ItemNumber, Name, BoxCode, Slot, UPC, PullDate, RetailPrice, UPCName, PullDateTitle, Boxes, Pack, Stems, CostUnit, Price, Amount, DesiredStartDate,
                                                    DefaultVendorId, CreationDate, CreatedBy, ModificationDate, ModifiedBy, FarmComments, Comments, CommentsUC, CommentsVC, ChangeReasonId, ChangeTypeId)
	                                        VALUES(StandingOrderRequestId, Source.ProductId, Source.RecipeId, Source.ProductCategoryId, Source.ItemNumber, Source.Name, Source.BoxCode, Source.Slot, Source.UPC, Source.PullDate, Source.RetailPrice,
                                                    Source.UPCName, Source.PullDateTitle, Source.Boxes, Source.Pack, Source.Stems, Source.CostUnit, Source.Price, Source.Amount, Source.DesiredStartDate, Source.DefaultVendorId, GETDATE(), Source.CreatedBy,
                                                    NULL, Source.ModifiedBy, Source.FarmComments, Source.Comments, Source.CommentsUC, Source.CommentsVC, Source.ChangeReasonId, Source.ChangeTypeId)
                                        OUTPUT $action, inserted.StandingOrderRequestLineId, inserted.ItemNumber, inserted.Boxes, inserted.CreationDate, inserted.CreatedBy, inserted.ModificationDate, inserted.ModifiedBy;", sqlInsertOrUpdate)
                ' Fill appends each batch's OUTPUT rows to the same table, so after the loop it
                ' holds the results of all batches.
                ad.Fill(dtInsertOrUpdate)
                Cmd.Parameters.Clear()
            Next
            If dtInsertOrUpdate.Rows.Count > 0 Then
                For Each row As DataRow In dtInsertOrUpdate.Rows
                    If row("$action").ToString = "INSERT" Then
                        ' Output rows carry no link to the source object, so a new line is found
                        ' by item number and box count among lines with no CreationDate yet.
                        ' Stamping CreationDate below takes the line out of later searches, so two
                        ' new lines with equal item number and boxes receive separate output rows
                        ' in turn.
                        Dim reqLine As StandingOrderRequestLine = (From i In SORequestLines Where i.StandingOrderRequestId = SORequestId AndAlso i.ExternalSequenceNumber = row("ItemNumber").ToString AndAlso
                                                                  i.Boxes = row("Boxes").ToString AndAlso i.CreationDate = Nothing Select i).FirstOrDefault
                        If reqLine IsNot Nothing Then
                            reqLine.Id = System.Convert.ToInt32(row("StandingOrderRequestLineId"))
                            reqLine.DateCreated = CDate(row("CreationDate").ToString)
                            reqLine.CreationDate = CDate(row("CreationDate").ToString)
                            reqLine.CreatedBy = row("CreatedBy").ToString

                            ' Logs the addition with "-" as the old value and the box count as the
                            ' new one, tagged with RequestVersion.
                            Me.InsertSORequestChange(reqLine.StandingOrderRequestId, reqLine.Id, reqLine.CreatedBy, "Addition", "-", reqLine.Boxes, reqLine.VendorCode, RequestVersion, Cmd)

                            If reqLine.DefaultVendorId IsNot Nothing Then
                                ' A result of 0 marks a non-partner vendor. Only then are the
                                ' line's vendor splits saved, and for new lines an IsThirdParty
                                ' change is logged.
                                Dim vendorIsPartner As Integer = dbMgrVendors.VendorIsPartner(reqLine.DefaultVendorId)
                                If vendorIsPartner = 0 Then
                                    Me.InsertSORequestChange(reqLine.StandingOrderRequestId, reqLine.Id, reqLine.CreatedBy, "IsThirdParty", "-", "True", reqLine.VendorCode, RequestVersion, Cmd)
                                    Me.SaveSORequestLineVendors(reqLine.Id, reqLine.OrderLineVendors, Cmd)
                                End If
                            End If

                            ' SaveSORLineBox runs for each matched line, inserted or updated, and
                            ' its return value replaces the line's box data.
                            reqLine.SORLineBox = SaveSORLineBox(reqLine.Id, reqLine.SORLineBox, DirectCast(user, BusinessEntities.ThinUser).CompleteName, Cmd)
                        End If
                    ElseIf row("$action").ToString = "UPDATE" Then
                        ' Updated lines are matched the same way, with an unset ModificationDate
                        ' marking a line that has not been stamped yet.
                        Dim reqLine As StandingOrderRequestLine = (From i In SORequestLines Where i.StandingOrderRequestId = SORequestId AndAlso i.ExternalSequenceNumber = row("ItemNumber").ToString AndAlso
                                                                 i.Boxes = row("Boxes").ToString AndAlso i.ModificationDate Is Nothing Select i).FirstOrDefault
                        If reqLine IsNot Nothing Then
                            reqLine.ModificationDate = CDate(row("ModificationDate").ToString)
                            reqLine.ModifiedBy = row("ModifiedBy").ToString
                            If reqLine.DefaultVendorId.HasValue Then
                                Dim vendorIsPartner As Integer = dbMgrVendors.VendorIsPartner(reqLine.DefaultVendorId)
                                If vendorIsPartner = 0 Then
                                    Me.SaveSORequestLineVendors(reqLine.Id, reqLine.OrderLineVendors, Cmd)
                                End If
                            End If

                            reqLine.SORLineBox = SaveSORLineBox(reqLine.Id, reqLine.SORLineBox, DirectCast(user, BusinessEntities.ThinUser).CompleteName, Cmd)

                            ' A line without a product takes no snapshot, and currentCode
                            ' supplies the company code for the snapshot.
                            If reqLine.Id <> -1 AndAlso reqLine.Product IsNot Nothing Then
                                dbMgrProduct.SaveProductSnapshot(reqLine.Product.Id, currentCode, reqLine.CreatedBy)
                            End If
                        End If
                    End If
                Next
            End If

            ' Approval statuses are added only after all batches have run, so lines inserted above
            ' already carry their stored Id.
            AddSORequestLinesApprovalStatus(SORequestLines, RequestVersion, user)
            For Each reqLine As StandingOrderRequestLine In SORequestLines
                ' The first row of each line's status result is copied onto the line, so a line
                ' with no status row makes Rows(0) throw.
                Dim dtAppStatus = GetSORequestLineApprovalStatus(reqLine.Id)
                reqLine.CurrentStatusId = System.Convert.ToInt32(dtAppStatus.Rows(0)("ApprovalStatusId"))
                reqLine.BoxesPending = System.Convert.ToInt32(dtAppStatus.Rows(0)("BoxesPending"))
                reqLine.BoxesPendingCentral = System.Convert.ToInt32(dtAppStatus.Rows(0)("BoxesPendingCentral"))
            Next
        End If
    End Function

    Private Shared Function AddSqlParameter(parameters As List(Of SqlClient.SqlParameter), value As Object) As String
        Dim name As String = "@p" & parameters.Count.ToString()
        parameters.Add(New SqlClient.SqlParameter(name, If(value, DBNull.Value)))
        Return name
    End Function

    ''' <summary>
    ''' Nothing leaves the table untouched, an empty list deletes all vendor rows of the line, and a
    ''' non-empty list is merged so the line's stored vendor rows follow it. Command is shared with
    ''' the caller, so its CommandText is cleared at the end.
    ''' </summary>
    Protected Function SaveSORequestLineVendors(SORequestLineId As Int32, SORequestLineVendors As List(Of StandingOrderRequestLineVendor), Command As SqlClient.SqlCommand) As List(Of StandingOrderRequestLineVendor)
        If SORequestLineVendors IsNot Nothing Then
            If SORequestLineVendors.Count > 0 Then
                Dim dtBox As New DataTable
                Dim ad As New SqlClient.SqlDataAdapter
                ad.SelectCommand = Command
                Dim sqlInsertOrUpdateVendor As String = String.Empty
                For Each row As StandingOrderRequestLineVendor In SORequestLineVendors
                    ' OrderLineId is set so the lookup after the MERGE finds this line's vendors.
                    row.OrderLineId = SORequestLineId
                    ' Values are written into the SQL text rather than sent as parameters. Only
                    ' VendorCode is quoted, with its single quotes doubled.
                    sqlInsertOrUpdateVendor &= String.Format(" SELECT {0} AS StandingOrderRequestLineId, {1} AS VendorId, '{2}' AS VendorCode, {3} AS Boxes UNION ALL ",
                                                SORequestLineId,
                                                row.VendorId,
                                                Replace(row.VendorCode, "'", "''"),
                                                row.Boxes)
                Next
                sqlInsertOrUpdateVendor = sqlInsertOrUpdateVendor.TrimEnd("UNION ALL".ToCharArray)
                ' Clearing removes parameters that the caller's MERGE batch left on the shared
                ' command.
                Command.Parameters.Clear()

                ' Rows match on line, vendor id and vendor code, and an inserted empty code is
                ' stored as "-". The BY SOURCE clause is limited to this line's id, so vendor rows
                ' of other lines are not deleted.
                Command.CommandText = String.Format(";WITH T AS({0})
                                            MERGE tblStandingOrderRequestLineVendors AS Target
                                            USING( 
	                                            SELECT T.StandingOrderRequestLineId, T.VendorId, T.Boxes, T.VendorCode FROM T
                                            ) AS Source ON (Target.StandingOrderRequestLineId = Source.StandingOrderRequestLineId AND Target.VendorId = Source.VendorId AND Target.VendorCode = Source.VendorCode)
                                            WHEN MATCHED THEN
	                                            UPDATE SET Boxes = Source.Boxes, [ModificationUtcDateTime] = GetUTCDate()
                                            WHEN NOT MATCHED  BY TARGET THEN
	                                            INSERT(StandingOrderRequestLineId, VendorId, VendorCode, Boxes, CreationUtcDateTime)
	                                            VALUES(Source.StandingOrderRequestLineId, Source.VendorId, (CASE WHEN Source.VendorCode <> '' THEN Source.VendorCode ELSE '-' END), Source.Boxes, GetUtcDate())
                                            WHEN NOT MATCHED BY SOURCE AND Target.StandingOrderRequestLineId = {1} THEN
	                                            DELETE
                                            OUTPUT $action, inserted.StandingOrderRequestLineId, inserted.VendorId, inserted.Boxes, inserted.VendorCode;", sqlInsertOrUpdateVendor, SORequestLineId)
                ad.Fill(dtBox)
                For Each Row As DataRow In dtBox.Rows
                    If Row("$action").ToString = "UPDATE" Or Row("$action").ToString = "INSERT" Then
                        ' Copies the stored vendor code back onto the first object with the same
                        ' vendor id; rows reported as DELETE are skipped.
                        Dim reqLineVendor As StandingOrderRequestLineVendor = (From i In SORequestLineVendors Where i.VendorId = Row("VendorId") AndAlso i.OrderLineId = SORequestLineId Select i).FirstOrDefault
                        If reqLineVendor IsNot Nothing Then
                            reqLineVendor.VendorCode = Row("VendorCode").ToString
                        End If
                    End If
                Next
            Else
                ' An empty list removes all vendor rows of the line.
                Command.CommandText = String.Format("DELETE FROM tblStandingOrderRequestLineVendors WHERE StandingOrderRequestLineId = {0}", SORequestLineId)
                Command.ExecuteNonQuery()
            End If
        End If
        Command.CommandText = String.Empty
    End Function

    ''' <summary>
    ''' Returns the new reference, that reference with ", UpdateError" when the write fails, or "-1,
    ''' GenerationError" when none could be generated. It opens its own connection through
    ''' ConnString, so the writes are not part of any command the caller holds open.
    ''' </summary>
    Function UpdateRequestReference(RequestId As Integer) As String
        Dim requestReference As Object = Me.GetNextSORReference
        If requestReference = "-1" Then
            requestReference = "-1, GenerationError"
            Return requestReference
        End If
        Dim SQLUpdate As String
        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        cn.Open()
        cmd.Connection = cn
        Try
            ' Both updates go in one batch: the request gets its reference, and the settings store
            ' it as the current one, which GetNextSORReference reads on its next call.
            SQLUpdate = String.Format(" UPDATE tblStandingOrderRequest SET Reference = {0} WHERE StandingOrderRequestId = {1}  ", DBManagerCommon.FormatSQLString(requestReference), RequestId)
            SQLUpdate &= String.Format(" UPDATE [Settings.Sales] SET CurrentStandingOrderRequestReference = {0} ", DBManagerCommon.FormatSQLString(requestReference))
            cmd.CommandText = SQLUpdate
            cmd.ExecuteNonQuery() 'update reference in tblStandingOrderRequest and in the sales settings
        Catch ex As Exception
            ' A failed update is reported in the return value only for a six-character reference
            ' such as SA0000; any other length rethrows.
            If requestReference.Length = 6 Then
                requestReference = requestReference + ", UpdateError"
                Return requestReference
            Else
                Throw ex
            End If
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
        Return requestReference
    End Function

    ''' <summary>
    ''' Only a company of type Comercializadora gets a reference; for any other type Result stays at
    ''' its initial value.
    ''' </summary>
    Function GetNextSORReference() As String
        Dim dbMgrSettings As New DBManagerSettings(ConnString)
        Dim Result As String = ""
        Dim companyTypeId As Integer = CInt(dbMgrSettings.GetGeneralSettings("CompanyTypeId"))
        Dim rerifyCompId As Integer = System.Convert.ToInt32(CompanyType.Comercializadora)
        If companyTypeId = rerifyCompId Then
            Dim cmd As New SqlClient.SqlCommand
            Dim SQLReference As String
            Dim cn As New SqlClient.SqlConnection
            cn.ConnectionString = connectionString
            Dim currentReference As Object = dbMgrSettings.GetSalesSettings("CurrentStandingOrderRequestReference")
            Try
                cn.Open()
                cmd.Connection = cn
                ' When no current reference is stored, SA0000 seeds the database function.
                Dim cRef As String = If(currentReference IsNot DBNull.Value, currentReference.ToString, "SA0000")

                SQLReference = String.Format(" SELECT dbo.[GetNextSORReference] ({0})", DBManagerCommon.FormatSQLString(cRef))
                cmd.CommandText = SQLReference
                ' The database function dbo.GetNextSORReference derives the next value from the
                ' current one.
                Result = cmd.ExecuteScalar()
            Catch ex As Exception
                ' An exception before the scalar result is assigned leaves Result empty and is
                ' returned as "-1", which UpdateRequestReference turns into GenerationError.
                If Result = String.Empty Then
                    Result = "-1"
                    Return Result
                Else
                    Throw ex
                End If
            Finally
                cn.Close()
                cn.Dispose()
                cmd.Dispose()
            End Try
        End If
        Return Result
    End Function

#End Region

End Class

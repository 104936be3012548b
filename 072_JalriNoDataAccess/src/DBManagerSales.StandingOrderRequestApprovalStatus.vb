' Saves and reads approval-status data for standing order request lines, plus an audit trail of
' vendor changes. All line statuses are serialized to XML and passed to a stored procedure in one
' call. Then, for partially approved or rescheduled lines that carry vendors, the stored vendor
' split is compared with the incoming one. The new vendors are saved, and each difference is
' written as a change row, with all of this sharing one command and connection. Read helpers query
' tables and database functions, and change reasons are upserted in one MERGE whose output is
' copied back onto the caller's objects.
Imports GalviNor.Core
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports System.Data.SqlClient
Partial Public Class DBManagerSales
    Inherits Common.DataAccess.DBManagerCommon

#Region "Standing Order Requests"

#Region "SQL Procedures"

    ''' <summary>
    ''' Writes one INSERT per item through the caller's command, so the rows go to whatever
    ''' connection that command already has open. Returns True once the loop ends, including for an
    ''' empty list; any database error propagates to the caller.
    ''' </summary>
    Protected Function SaveSORequestModificationReportItems(ModificationReportItems As List(Of ModificationReportItem),
                                                            RequestVersion As Integer,
                                                            Command As SqlClient.SqlCommand) As Boolean

        Dim Query As String = ""
        For Each item In ModificationReportItems
            Query = "INSERT INTO tblStandingOrderRequestChanges(StandingOrderRequestId, StandingOrderRequestLineId, Version, ChangeUtcDate, ChangedBy, FieldName, OldValue, NewValue, ProductName) VALUES ("
            Query += item.Id.ToString() + ","
            ' A LineId of -1 marks a request-level change and is stored as NULL instead of a line
            ' reference.
            Query += IIf(item.LineId <> -1, item.LineId.ToString(), "NULL") + ","
            Query += RequestVersion.ToString() + ","
            Query += "GetUtcDate(),"
            Query += "@ChangedBy,"
            Query += "@FieldName,"
            Query += "@OldValue,"
            Query += "@NewValue,"
            Query += "@ProductName"
            Query += ")"

            ' Parameters are cleared before each item so the same names can be added again. They
            ' are cleared again after execution, so the shared command is handed back to the
            ' caller with no parameters.
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@ChangedBy", SqlTextValue(item.CreatedBy))
            Command.Parameters.AddWithValue("@FieldName", SqlTextValue(item.FieldName))
            Command.Parameters.AddWithValue("@OldValue", SqlTextValue(item.OldValue))
            Command.Parameters.AddWithValue("@NewValue", SqlTextValue(item.NewValue))
            ' An empty product name is stored as NULL; a Nothing product also ends up as NULL
            ' through SqlTextValue.
            Command.Parameters.AddWithValue("@ProductName", If(item.Product <> "", SqlTextValue(item.Product), CObj(DBNull.Value)))

            Command.CommandText = Query
            Command.ExecuteNonQuery()
            Command.Parameters.Clear()
        Next

        Return True
    End Function
    ''' <summary>
    ''' Turns a Nothing string into DBNull so the parameter is sent as SQL NULL rather than left
    ''' without a value; any other string, including an empty one, is passed as is.
    ''' </summary>
    Private Shared Function SqlTextValue(value As String) As Object
        Return If(value Is Nothing, CObj(DBNull.Value), CObj(value))
    End Function
    ''' <summary>
    ''' Builds change-report items by comparing the incoming vendors of a line with the vendors
    ''' currently stored for it. This must run before the new vendors are saved, or the stored
    ''' values would already match. Vendors that are stored but absent from the request produce no
    ''' item.
    ''' </summary>
    Protected Function GetSORLineVendorsModificationReportItems(RequestLineForApproval As BusinessEntities.RequestLineApprovalStatus) As List(Of BusinessEntities.ModificationReportItem)
        Dim ModificationReportItems As New List(Of ModificationReportItem)
        Dim compareSORLineVendors As List(Of StandingOrderRequestLineVendor)

        compareSORLineVendors = GetSORequestLineVendors(RequestLineForApproval.StandingOrderRequestLineId)
        If (Not RequestLineForApproval.RequestLineVendors Is Nothing) Then
            For Each Vendor In RequestLineForApproval.RequestLineVendors
                ' Vendors are matched by VendorCode only; if the stored list holds several rows
                ' with the same code, the first one is used.
                Dim VendorStored As BusinessEntities.StandingOrderRequestLineVendor = compareSORLineVendors.Find(Function(x) x.VendorCode = Vendor.VendorCode)
                If (Not VendorStored Is Nothing) Then
                    ' Example: stored V1 with 10 boxes and incoming V1 with 12 gives a "Grower"
                    ' item with old value "V1: 10" and new value "V1: 12". Equal box counts give
                    ' no item.
                    If (Vendor.Boxes <> VendorStored.Boxes) Then
                        Dim ModificationReportItem As New ModificationReportItem()
                        ModificationReportItem.Product = "-"
                        ModificationReportItem.FieldName = "Grower"
                        ModificationReportItem.OldValue = VendorStored.VendorCode + ": " + VendorStored.Boxes.ToString()
                        ModificationReportItem.NewValue = Vendor.VendorCode + ": " + Vendor.Boxes.ToString()
                        ModificationReportItem.Id = RequestLineForApproval.StandingOrderRequestId
                        ModificationReportItem.LineId = RequestLineForApproval.StandingOrderRequestLineId
                        ModificationReportItem.CreatedBy = RequestLineForApproval.UserName
                        ModificationReportItems.Add(ModificationReportItem)
                    End If
                Else
                    ' A vendor that is not stored yet is recorded as "GrowerAddition", with "-" as
                    ' the old value.
                    Dim ModificationReportItem As New ModificationReportItem()
                    ModificationReportItem.Product = "-"
                    ModificationReportItem.FieldName = "GrowerAddition"
                    ModificationReportItem.OldValue = "-"
                    ModificationReportItem.NewValue = Vendor.VendorCode + ": " + Vendor.Boxes.ToString()
                    ModificationReportItem.Id = RequestLineForApproval.StandingOrderRequestId
                    ModificationReportItem.LineId = RequestLineForApproval.StandingOrderRequestLineId
                    ModificationReportItem.CreatedBy = RequestLineForApproval.UserName
                    ModificationReportItems.Add(ModificationReportItem)
                End If

            Next
        End If

        Return ModificationReportItems
    End Function
    ''' <summary>
    ''' Returns the right-trimmed integration code of the combo whose ComboId equals RecipeId. It
    ''' returns an empty string when no row matches or the column is NULL.
    ''' </summary>
    Public Function GetSORLineIntegrationCode(RecipeId As Integer) As String
        Dim Query As String
        Dim sqlDT As DataTable
        Dim IntegrationCode As String = ""
        Try
            Query = String.Format("SELECT ISNULL(RTRIM(IntegrationCode), '') IntegrationCode FROM tblCombos WHERE ComboId = ({0})", RecipeId)
            sqlDT = GetDataTable(Query, 3200)
            If (sqlDT.Rows.Count > 0) Then
                IntegrationCode = sqlDT.Rows(0)("IntegrationCode").ToString()
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return IntegrationCode
    End Function
    ''' <summary>
    ''' Returns every change-reason row ordered by id; SaveSORequestChangeReasons maintains this
    ''' same table.
    ''' </summary>
    Public Function GetSORequestChangeReasons() As DataTable
        Dim Query As String = "SELECT * FROM tblStandingOrderRequestChangeReasons ORDER BY StandingOrderRequestChangeReasonId ASC"

        Return GetDataTable(Query)
    End Function
    Public Function GetSORequestChangeTypes() As DataTable
        Dim Query As String = "SELECT * FROM tblSORChangeTypes ORDER BY StandingOrderRequestChangeTypeId ASC"

        Return GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Reads a line's ApprovalStatusId, BoxesPending and BoxesPendingCentral from the table-valued
    ''' database function for that line id.
    ''' </summary>
    Protected Function GetSORequestLineApprovalStatus(SORequestLine As Integer) As DataTable
        Dim Query As String
        Dim drSORLineVendorsApprovalStatus As DataTable

        Try
            Query = String.Format(" SELECT ApprovalStatusId, BoxesPending, BoxesPendingCentral FROM [dbo].[GetSORequestLineApprovalStatus]({0})", SORequestLine)
            drSORLineVendorsApprovalStatus = GetDataTable(Query, 3200)
        Catch ex As Exception
            Throw ex
        End Try

        Return drSORLineVendorsApprovalStatus
    End Function
    ''' <summary>
    ''' Calls a scalar database function for the line, passing the fixed list '2,3,5' as its second
    ''' argument. The result is converted to Integer, and the function uses its own connection,
    ''' which is closed and disposed in every case.
    ''' </summary>
    Protected Function GetSORCountRejectedComments(SORLineId As Integer) As Integer
        Dim cmd As New SqlCommand()

        cmd.Connection = New SqlConnection(ConnString)
        Dim count As Integer

        Try
            cmd.Connection.Open()
            cmd.CommandText = $" SELECT dbo.CountSORequestLineCommentsRejectedBoxes({SORLineId}, '2,3,5')"
            count = cmd.ExecuteScalar()

        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try
        Return count
    End Function
    ''' <summary>
    ''' Returns all columns produced by the database function for every line of the given request.
    ''' </summary>
    Public Function GetSORequestLinesApprovalStatus(RequestId As Integer) As DataTable
        Dim Query As String
        Dim SORLinesApprovalStatus As DataTable

        Try
            Query = String.Format(" SELECT * FROM [dbo].[GetRequestLinesApprovalStatus]({0})", RequestId)
            SORLinesApprovalStatus = GetDataTable(Query, 3200)
        Catch ex As Exception
            Throw ex
        End Try

        Return SORLinesApprovalStatus
    End Function
    ''' <summary>
    ''' Creates the initial status record for each request line and saves all of them in one call.
    ''' Each record gets status 0, the current local time, and the line's boxes and price. An empty
    ''' list saves nothing.
    ''' </summary>
    Protected Function AddSORequestLinesApprovalStatus(SORequestLines As List(Of JalriNo.BusinessEntities.StandingOrderRequestLine),
                                       RequestVersion As Integer,
                                       User As BusinessEntities.User)

        Dim db As New DBManagerVendors(ConnectionString)
        Dim isPartner As Boolean = False
        Dim requestlineApprovalStatusColl As New List(Of RequestLineApprovalStatus)

        For Each requestline As StandingOrderRequestLine In SORequestLines

            Dim lineApprovalStatus As New RequestLineApprovalStatus()

            ' A line without a default vendor is treated as a partner, so its third-party flag
            ' becomes 0. Otherwise the vendor lookup decides: partner gives 0, any other vendor
            ' gives 1.
            If (Not requestline.DefaultVendorId.HasValue) Then
                isPartner = True
            Else
                isPartner = db.VendorIsPartner(requestline.DefaultVendorId)
            End If

            lineApprovalStatus.StandingOrderRequestLineId = requestline.Id
            lineApprovalStatus.StandingOrderRequestId = requestline.StandingOrderRequestId
            lineApprovalStatus.StatusDateApplied = Now
            lineApprovalStatus.Boxes = requestline.Boxes
            lineApprovalStatus.ApprovalStatusId = 0
            lineApprovalStatus.UserName = User.UserName.ToString()
            lineApprovalStatus.Price = requestline.Price
            lineApprovalStatus.UserId = User.Id
            ' Both comment fields are given the literal text "NULL", not a database null.
            lineApprovalStatus.CommentsUC = "NULL"
            lineApprovalStatus.CommentsVC = "NULL"
            lineApprovalStatus.IsthirdPartyVendor = If(isPartner, 0, 1)
            lineApprovalStatus.Version = RequestVersion

            requestlineApprovalStatusColl.Add(lineApprovalStatus)
        Next

        If (requestlineApprovalStatusColl.Count > 0) Then
            ' The process name "SORequest" is passed to the stored procedure as @Process.
            SaveRequestLinesApprovalStatus(requestlineApprovalStatusColl, "SORequest")
        End If

    End Function
    ''' <summary>
    ''' Counts the status rows stored for one request line, using a parameterized query on a
    ''' connection that is opened and disposed within this call.
    ''' </summary>
    Protected Function CountSORequestLineApprovalStatus(SORequestLine As Integer) As Integer
        Dim Con As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Con.Open()

        Dim count As Integer
        Command.Connection = Con

        Try
            Command.Parameters.Clear()

            Command.CommandText = "SELECT ISNULL(COUNT(*),0) FROM tblStandingOrderRequestLinesApprovalStatus " +
                                 "WHERE StandingOrderRequestLineId = @StandingOrderRequestLineId"
            Command.Parameters.AddWithValue("@StandingOrderRequestLineId", SORequestLine)
            count = Command.ExecuteScalar()

        Catch ex As Exception
            Throw ex
        Finally
            Con.Close()
            Command.Dispose()
            Con.Dispose()
        End Try
        Return count
    End Function

    ''' <summary>
    ''' Sets the line's default vendor to the given vendor id. The statement runs through
    ''' ExecuteScalar, and its result is ignored.
    ''' </summary>
    Protected Function updateRequestLineDefaultVendorId(StandingOrderRequestLineId As Integer, SORLineVendorId As Integer)
        Dim cnx As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        cnx.Open()
        cmd.Connection = cnx

        Try
            cmd.Parameters.Clear()
            cmd.CommandText = String.Format("UPDATE tblStandingOrderRequestLines SET DefaultVendorId = {0} WHERE StandingOrderRequestLineId = {1}", SORLineVendorId, StandingOrderRequestLineId)
            cmd.ExecuteScalar()

        Catch ex As Exception
            Throw ex
        Finally
            cnx.Close()
            cmd.Dispose()
            cnx.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs in two phases on separate connections. First, the whole status list is serialized to
    ''' XML and saved by the stored procedure. Then vendor allocations and change rows are written
    ''' for the lines that need them. If the procedure fails, the exception is rethrown and the
    ''' vendor phase never runs.
    ''' </summary>
    Public Function SaveRequestLinesApprovalStatus(SORequestLinesApprovalStatus As List(Of BusinessEntities.RequestLineApprovalStatus), Process As String)

        Dim cmd As New SqlCommand()
        Dim dbp As New DBManagerProcurement(ConnString)
        Dim ModificationReportItems As List(Of ModificationReportItem)

        cmd.Connection = New SqlConnection(ConnString)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "SaveStandingOrderRequestLinesApprovalStatus"

        ' The XmlSerializer writes the list using the public members of RequestLineApprovalStatus.
        ' The stored procedure receives that XML text as one string parameter.
        Dim mySerializer As New System.Xml.Serialization.XmlSerializer(GetType(List(Of JalriNo.BusinessEntities.RequestLineApprovalStatus)))
        Dim myWriter As New System.IO.StringWriter()
        mySerializer.Serialize(myWriter, SORequestLinesApprovalStatus)
        myWriter.Close()

        Dim myString As String = myWriter.ToString()

        Dim pRequestLinesApprovalStatus As New SqlParameter
        pRequestLinesApprovalStatus.ParameterName = "@RequestLinesApprovalStatus"
        pRequestLinesApprovalStatus.Direction = ParameterDirection.Input
        pRequestLinesApprovalStatus.Value = myString
        cmd.Parameters.Add(pRequestLinesApprovalStatus)

        Dim pProcess As New SqlParameter
        pProcess.ParameterName = "@Process"
        pProcess.Direction = ParameterDirection.Input
        pProcess.Value = Process
        cmd.Parameters.Add(pProcess)

        Try
            cmd.Connection.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            CloseConnection(cmd.Connection)
            CloseCommand(cmd)
        End Try

        ' One connection and command are reused for every vendor save and change-row insert in the
        ' loop below. SaveSORequestModificationReportItems clears the command's parameters, so
        ' each call starts from a clean command.
        Dim cmdvendor As New SqlClient.SqlCommand
        Dim cnxvendor As New SqlClient.SqlConnection(ConnString)
        Try
            cnxvendor.Open()

            cmdvendor.Connection = cnxvendor

            For Each dr In SORequestLinesApprovalStatus
                ' Only partially approved or rescheduled lines that carry a vendor list get vendor
                ' handling; any other status skips this block entirely.
                If ((dr.ApprovalStatusId = Int32.Parse(ApprovalStatus.PartiallyApproved) Or dr.ApprovalStatusId = Int32.Parse(ApprovalStatus.Re_Scheduled)) And (Not dr.RequestLineVendors Is Nothing)) Then
                    If (dr.RequestLineVendors.Count > 0) Then
                        ' Differences are computed against the database before
                        ' SaveSORequestLineVendors replaces the stored vendors, and they are
                        ' stamped with the line's version.
                        ModificationReportItems = GetSORLineVendorsModificationReportItems(dr)
                        SaveSORequestLineVendors(dr.StandingOrderRequestLineId, dr.RequestLineVendors, cmdvendor)
                        If (ModificationReportItems.Count > 0) Then
                            SaveSORequestModificationReportItems(ModificationReportItems, dr.Version, cmdvendor)
                        End If
                    End If

                    If dr.ApprovalStatusId = Int32.Parse(ApprovalStatus.Re_Scheduled) Then

                        ' For a rescheduled line whose current vendor is not a partner, the first
                        ' incoming vendor becomes the line's default vendor.
                        If (dr.IsthirdPartyVendor = 1 AndAlso dr.RequestLineVendors.Count > 0) Then
                            updateRequestLineDefaultVendorId(dr.StandingOrderRequestLineId, dr.RequestLineVendors(0).VendorId)
                        End If

                    End If

                End If
            Next

        Catch ex As Exception
            Throw ex
        Finally
            cnxvendor.Close()
            cmdvendor.Dispose()
            cnxvendor.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Inserts new change reasons and updates existing ones in a single MERGE, then copies the
    ''' generated ids and audit fields back onto the same objects. It returns the caller's list. An
    ''' empty list is returned without touching the database.
    ''' </summary>
    Public Function SaveSORequestChangeReasons(SORequestChangeReasons As List(Of StandingOrderRequestChangeReason)) As List(Of StandingOrderRequestChangeReason)
        If SORequestChangeReasons.Count > 0 Then
            Dim cmd As New SqlCommand()
            Dim cnx As New SqlConnection(ConnString)
            cmd.Connection = cnx

            Dim sqlDT As New DataTable()
            Dim sqlDA As New SqlDataAdapter()
            sqlDA.SelectCommand = cmd

            Dim stringBuilder As String = String.Empty
            Dim reasonIndex As Integer = 0

            cmd.Parameters.Clear()

            ' Each reason becomes one SELECT row of literal ids with indexed parameters. For
            ' example, two reasons use @Reason0, @CreatedBy0, @ModifiedBy0 and @Reason1,
            ' @CreatedBy1, @ModifiedBy1, and the rows are joined by UNION ALL.
            For Each reasonItem In SORequestChangeReasons
                stringBuilder &= $"SELECT {reasonItem.StandingOrderRequestChangeReasonId} AS StandingOrderRequestChangeReasonId, " &
                                $"@Reason{reasonIndex} AS StandingOrderRequestChangeReason, " &
                                $"@CreatedBy{reasonIndex} AS CreatedBy, @ModifiedBy{reasonIndex} AS ModifiedBy, " &
                                $"{reasonItem.IsActive} AS IsActive  UNION ALL "
                cmd.Parameters.AddWithValue($"@Reason{reasonIndex}", SqlTextValue(reasonItem.StandingOrderRequestChangeReason))
                cmd.Parameters.AddWithValue($"@CreatedBy{reasonIndex}", SqlTextValue(reasonItem.CreatedBy))
                cmd.Parameters.AddWithValue($"@ModifiedBy{reasonIndex}", SqlTextValue(reasonItem.ModifiedBy))
                reasonIndex += 1
            Next

            ' TrimEnd removes trailing characters from the set U, N, I, O, A, L and space, not the
            ' exact phrase. It stops at the final "e" of "IsActive", which leaves the last SELECT
            ' intact.
            stringBuilder = stringBuilder.TrimEnd("UNION ALL".ToCharArray)

            ' A matched row is changed only when the source ModifiedBy is not NULL; otherwise the
            ' target keeps all its values. Unmatched rows are inserted with the current date. The
            ' OUTPUT clause returns $action with the inserted values, and Fill reads these as the
            ' result set.
            cmd.CommandText = $";WITH T AS({stringBuilder})
                                        MERGE tblStandingOrderRequestChangeReasons AS Target
                                        USING( 
	                                        SELECT T.StandingOrderRequestChangeReasonId, T.StandingOrderRequestChangeReason, T.CreatedBy, T.ModifiedBy, T.IsActive FROM T) AS Source ON 
                                            (Target.StandingOrderRequestChangeReasonId = Source.StandingOrderRequestChangeReasonId)
                                        WHEN MATCHED THEN
	                                        UPDATE SET StandingOrderRequestChangeReason = (CASE WHEN (Source.ModifiedBy) IS NOT NULL THEN Source.StandingOrderRequestChangeReason ELSE Target.StandingOrderRequestChangeReason END),
											           ModifiedBy = (CASE WHEN (Source.ModifiedBy) IS NOT NULL THEN Source.ModifiedBy ELSE Target.ModifiedBy END),
											           ModificationDate = (CASE WHEN (Source.ModifiedBy) IS NOT NULL THEN GETDATE() ELSE Target.ModificationDate END),
                                                       IsActive = (CASE WHEN (Source.ModifiedBy) IS NOT NULL THEN Source.IsActive ELSE Target.IsActive END)
                                        WHEN NOT MATCHED BY TARGET THEN
	                                        INSERT(StandingOrderRequestChangeReason, CreatedBy, DateCreated, IsActive)
	                                        VALUES(Source.StandingOrderRequestChangeReason, Source.CreatedBy, GETDATE(), Source.IsActive)
                                        OUTPUT $action, inserted.StandingOrderRequestChangeReasonId, inserted.StandingOrderRequestChangeReason, inserted.CreatedBy, inserted.DateCreated, inserted.ModifiedBy, inserted.ModificationDate;"
            Try
                cnx.Open()
                sqlDA.Fill(sqlDT)
            Finally
                cnx.Close()
                sqlDA.Dispose()
                cmd.Dispose()
                cnx.Dispose()
            End Try

            If sqlDT.Rows.Count > 0 Then
                For Each sqlRow As DataRow In sqlDT.Rows
                    ' Inserted rows are matched back to the input by reason text, because their
                    ' ids were only just generated. If two inputs share the same text, only the
                    ' first one receives the new id.
                    If sqlRow("$action").ToString() = "INSERT" Then
                        Dim requestReason = SORequestChangeReasons.Where(Function(p) p.StandingOrderRequestChangeReason = sqlRow("StandingOrderRequestChangeReason").ToString()).Select(Function(i) i).FirstOrDefault()
                        If (Not requestReason Is Nothing) Then
                            requestReason.StandingOrderRequestChangeReasonId = System.Convert.ToInt32(sqlRow("StandingOrderRequestChangeReasonId"))
                            requestReason.DateCreated = sqlRow("DateCreated").ToString()
                            requestReason.CreatedBy = sqlRow("CreatedBy").ToString()
                        End If
                    ElseIf sqlRow("$action").ToString() = "UPDATE" Then
                        ' Updated rows are matched by id. A NULL modification date or modifier
                        ' from the database becomes an empty nullable date or Nothing.
                        Dim requestReason = SORequestChangeReasons.Where(Function(p) p.StandingOrderRequestChangeReasonId = System.Convert.ToInt32(sqlRow("StandingOrderRequestChangeReasonId"))).Select(Function(i) i).FirstOrDefault()
                        If (Not requestReason Is Nothing) Then
                            requestReason.ModificationDate = If(sqlRow("ModificationDate") IsNot DBNull.Value, System.Convert.ToDateTime(sqlRow("ModificationDate")), New Date?())
                            requestReason.ModifiedBy = If(sqlRow("ModifiedBy") IsNot DBNull.Value, sqlRow("ModifiedBy").ToString(), Nothing)
                        End If
                    End If
                Next
            End If
        End If
        Return SORequestChangeReasons
    End Function
#End Region
#End Region
End Class

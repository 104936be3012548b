' Reads standing order requests, their lines and their line vendors from SQL Server, and writes
' change-log rows for requests. Each query is built as SQL text, with numeric ids formatted
' straight in and strings passed through FormatSQLString. Each read method opens its own
' connection and closes the reader, the connection and the command in a Finally block.
' GetStandingOrderRequest hands the matched row to LoadSORequest, which fills a request and then
' calls GetStandingOrderRequestLines, so that call opens a second connection while the first
' reader is still open. The change-log inserts instead run on a command supplied by the caller,
' using whatever connection and transaction it carries.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports System.Collections.Generic
Imports GalviNor.Core.Runtime

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "Standing Order Request"

#Region "tblStandingOrderRequestChanges"


    ''' <summary>
    ''' Writes one change row per call. A SORequestLineId of -1 marks a request-level change and is
    ''' stored as NULL; otherwise the row is tied to that line. The supplied RequestVersion is
    ''' recorded, so the caller decides which version the change belongs to.
    ''' </summary>
    Protected Function InsertSORequestChange(ByVal SORequestId As Integer, ByVal SORequestLineId As Integer, ByVal ChangedBy As String, ByVal FieldName As String, ByVal OldValue As String, ByVal NewValue As String, ByVal Product As String, ByVal RequestVersion As Integer, ByVal Command As SqlCommand) As Boolean
        Dim SQLQuery As String = ""

        'FieldName, OldValue, NewValue

        SQLQuery = "INSERT INTO tblStandingOrderRequestChanges(StandingOrderRequestId, StandingOrderRequestLineId, Version, ChangeUtcDate, ChangedBy, FieldName, OldValue, NewValue, ProductName) VALUES ("
        SQLQuery &= SORequestId.ToString & ","
        SQLQuery &= IIf(SORequestLineId <> -1, SORequestLineId.ToString, "NULL") & ","
        SQLQuery &= RequestVersion.ToString & ","
        ' The timestamp comes from the database server's UTC clock, not from the client, so every
        ' row is stamped in the same time base.
        SQLQuery &= "GetUtcDate()," 'ChangeUtcDate 

        SQLQuery &= DBManagerCommon.FormatSQLString(ChangedBy) & "," ' ChangedBy
        SQLQuery &= DBManagerCommon.FormatSQLString(FieldName) & "," ' FieldName

        SQLQuery &= DBManagerCommon.FormatSQLString(OldValue) & "," 'OldValue
        SQLQuery &= DBManagerCommon.FormatSQLString(NewValue) & "," 'NewValue

        ' Only the exact text "NULL" becomes SQL NULL here. For example, Product "NULL" writes
        ' NULL and Product "Roses" writes the quoted string.
        SQLQuery &= IIf(Product <> "NULL", DBManagerCommon.FormatSQLString(Product), "NULL") 'ProductName

        SQLQuery &= ")"

        ' The caller must have attached an open connection, and any transaction, to Command. This
        ' method only sets the text and executes it.
        Command.CommandText = SQLQuery
        Command.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Overload that logs vendor assignments. It writes one row per vendor, with NewValue formatted
    ''' as "VendorCode: Boxes". For example, vendor "V12" with 5 boxes gives "V12: 5". Every row
    ''' repeats the same OldValue, and an empty list writes nothing.
    ''' </summary>
    Protected Function InsertSORequestChange(ByVal SORequestId As Integer, ByVal SORequestLineId As Integer, ByVal ChangedBy As String, ByVal FieldName As String, ByVal OldValue As String, ByVal NewValue As List(Of StandingOrderRequestLineVendor), ByVal Product As String, ByVal RequestVersion As Integer, ByVal Command As SqlCommand) As Boolean
        Dim SQLQuery As String = ""

        'FieldName, OldValue, NewValue

        For Each Vendor As StandingOrderRequestLineVendor In NewValue
            ' The query is reassigned rather than appended on each pass, so each iteration
            ' executes exactly one INSERT.
            SQLQuery = "INSERT INTO tblStandingOrderRequestChanges(StandingOrderRequestId, StandingOrderRequestLineId, Version, ChangeUtcDate, ChangedBy, FieldName, OldValue, NewValue, ProductName) VALUES ("
            SQLQuery &= SORequestId.ToString & ","
            SQLQuery &= IIf(SORequestLineId <> -1, SORequestLineId.ToString, "NULL") & ","
            SQLQuery &= RequestVersion.ToString & ","
            SQLQuery &= "GetUtcDate()," 'ChangeUtcDate 

            SQLQuery &= DBManagerCommon.FormatSQLString(ChangedBy) & "," ' ChangedBy
            SQLQuery &= DBManagerCommon.FormatSQLString(FieldName) & "," ' FieldName

            SQLQuery &= DBManagerCommon.FormatSQLString(OldValue) & "," 'OldValue
            SQLQuery &= DBManagerCommon.FormatSQLString(Vendor.VendorCode & ": " & Vendor.Boxes.ToString) & "," 'NewValue

            SQLQuery &= IIf(Product <> "NULL", DBManagerCommon.FormatSQLString(Product), "NULL") 'ProductName

            SQLQuery &= ")"

            ' The same caller-owned command is reused for every vendor. Its CommandText is
            ' overwritten before each execution.
            Command.CommandText = SQLQuery
            Command.ExecuteNonQuery()
        Next
    End Function

#End Region

#Region "Queries"

    ' ''' <summary>
    ' ''' Returns a standing order request according to the id specified, otherwise according to the reference specified.
    ' ''' </summary>
    Protected Function GetStandingOrderRequest(ByVal SORequestId As Integer, ByVal SORequestReference As String) As StandingOrderRequest
        Dim connection As New SqlConnection(MyBase.ConnString)
        Dim command As New SqlCommand
        Dim SQLQuery As String
        Dim reader As SqlDataReader

        ' An id other than -1 takes precedence, and the reference is used only when the id is -1
        ' and the reference is non-empty.
        If SORequestId <> -1 Then
            SQLQuery = String.Format(" SELECT * FROM tblStandingOrderRequest WHERE StandingOrderRequestId = {0}",
                                   SORequestId)
        ElseIf SORequestReference <> String.Empty Then
            ' UPPER is applied only to the supplied value. A lowercase input therefore matches
            ' only a reference that is stored in upper case.
            SQLQuery = String.Format(" SELECT * FROM tblStandingOrderRequest WHERE Reference = UPPER({0})",
                                   DBManagerCommon.FormatSQLString(SORequestReference))
        End If

        connection.Open()

        command.Connection = connection
        command.CommandText = SQLQuery

        Try
            reader = command.ExecuteReader

            ' Only the first row is read. A reference that appears on several rows returns
            ' whichever row the server yields first, since there is no ORDER BY.
            If reader.Read Then
                ' LoadSORequest reads from this still-open reader and also loads the request's
                ' lines on a separate connection before the Finally block runs.
                Return LoadSORequest(reader)
            Else
                Return Nothing
            End If


        Catch ex As Exception
            ' An error reaches the caller, so only a missing request returns Nothing.
            Throw
        Finally
            ' The reader is closed before the connection it depends on.
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If

            connection.Close()
            connection.Dispose()
            command.Dispose()
        End Try
    End Function

    ' ''' <summary>
    ' ''' Returns a list of request lines for the specified request id
    ' ''' </summary>
    ' ''' <param name="SORequestId">Request Id</param>
    ' ''' <returns>List of request lines</returns>
    Protected Function GetStandingOrderRequestLines(ByVal SORequestId As Integer) As List(Of StandingOrderRequestLine)
        Dim connection As New SqlConnection(MyBase.ConnString)
        Dim command As New SqlCommand
        Dim SQLQuery As String
        Dim reader As SqlDataReader
        Dim Lines As New List(Of StandingOrderRequestLine)
        Dim Line As StandingOrderRequestLine

        ' Lines come back in ascending line-id order, so callers get a stable sequence.
        SQLQuery = String.Format(" SELECT * FROM tblStandingOrderRequestLines WHERE StandingOrderRequestId = {0} ORDER BY StandingOrderRequestLineId ASC", SORequestId)


        connection.Open()

        command.Connection = connection
        command.CommandText = SQLQuery

        Try
            reader = command.ExecuteReader

            While reader.Read
                Line = New StandingOrderRequestLine
                ' The object returned by LoadSORequestLine replaces the one created on the line
                ' above.
                Line = LoadSORequestLine(reader)

                Lines.Add(Line)
            End While

        Catch ex As Exception
            Lines = Nothing

            ' On error the exception propagates, so the list is returned only after a clean read.
            Throw ex
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If

            connection.Close()
            connection.Dispose()
            command.Dispose()
        End Try

        ' A request with no lines yields an empty list, not Nothing.
        Return Lines
    End Function

    'Returns a datatable containing Request information according to the id specified.
    Protected Function GetSORequestById(ByVal RequestId As Integer) As DataTable
        ' Returns the raw row as a DataTable, with no entity mapping, customer lookup or lines,
        ' unlike GetStandingOrderRequest.
        Dim SQLQuery As String = String.Format(" SELECT * FROM tblStandingOrderRequest WHERE StandingOrderRequestId = {0}", RequestId)
        Return MyBase.GetDataTable(SQLQuery, 3600)
    End Function

    ' ''' <summary>
    ' ''' Returns a datatable containing the RequestLines according to the specified RequestId
    ' ''' </summary>
    Protected Function GetSORequestLinesByRequestId(ByVal SORequestId As Integer) As DataTable
        ' Unlike GetStandingOrderRequestLines there is no ORDER BY, so the row order is left to
        ' the server.
        Dim SQLQuery As String = String.Format(" SELECT * FROM tblStandingOrderRequestLines WHERE StandingOrderRequestId = {0}", SORequestId)
        Return MyBase.GetDataTable(SQLQuery, 3600)
    End Function

    ' ''' <summary>
    ' ''' Returns a request line of the specified id
    ' ''' </summary>
    ' ''' <returns>request line</returns>
    Protected Function GetStandingOrderRequestLine(ByVal SORequestLineId As Integer) As StandingOrderRequestLine
        Dim connection As New SqlConnection(MyBase.ConnString)
        Dim command As New SqlCommand
        Dim SQLQuery As String
        Dim reader As SqlDataReader
        Dim RequestLine As StandingOrderRequestLine

        SQLQuery = String.Format(" SELECT * FROM tblStandingOrderRequestLines WHERE StandingOrderRequestLineId = {0} ", SORequestLineId)


        connection.Open()

        command.Connection = connection
        command.CommandText = SQLQuery

        Try
            reader = command.ExecuteReader
            ' If several rows were returned, the last one read would win. If none match,
            ' RequestLine stays Nothing and Nothing is returned.
            While reader.Read
                RequestLine = New StandingOrderRequestLine
                RequestLine = LoadSORequestLine(reader)
            End While
        Catch ex As Exception
            RequestLine = Nothing

            Throw ex
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If

            connection.Close()
            connection.Dispose()
            command.Dispose()
        End Try

        Return RequestLine
    End Function

    ' ''' <summary>
    ' ''' Get the stadingorder request line vendors given the request line id
    ' ''' </summary>
    Public Function GetSORequestLineVendors(ByVal SORequestLineId As Integer) As List(Of StandingOrderRequestLineVendor)
        Dim connection As New SqlConnection(MyBase.ConnString)
        Dim command As New SqlCommand
        Dim sql As String
        Dim reader As SqlDataReader
        Dim vendors As New List(Of StandingOrderRequestLineVendor)
        Dim vendor As StandingOrderRequestLineVendor

        ' Errors here are traced and swallowed rather than rethrown. A failure therefore returns
        ' Nothing, while a line with no vendors returns an empty list, and callers must tell the
        ' two apart.
        sql = String.Format(" SELECT * FROM tblStandingOrderRequestLineVendors WHERE StandingOrderRequestLineId = {0}", SORequestLineId)

        connection.Open()
        command.Connection = connection
        command.CommandText = sql

        Try
            reader = command.ExecuteReader
            While reader.Read
                ' Every column is converted through Cast with an explicit TypeCode, so database
                ' values are mapped to the entity's types field by field.
                vendor = New StandingOrderRequestLineVendor With {
                    .Id = DBManagerCommon.Cast(reader("StandingOrderRequestLineVendorId"), TypeCode.Int32, False),
                    .OrderLineId = DBManagerCommon.Cast(reader("StandingOrderRequestLineId"), TypeCode.Int32, False),
                    .VendorId = DBManagerCommon.Cast(reader("VendorId"), TypeCode.Int32, False),
                    .VendorCode = DBManagerCommon.Cast(reader("VendorCode"), TypeCode.String, False),
                    .Boxes = DBManagerCommon.Cast(reader("Boxes"), TypeCode.Int32, False),
                    .CreationDate = DBManagerCommon.Cast(reader("CreationUtcDateTime"), TypeCode.DateTime, False),
                    .DateModified = DBManagerCommon.Cast(reader("ModificationUtcDateTime"), TypeCode.DateTime, False)
                }
                vendors.Add(vendor)
            End While
        Catch ex As Exception
            vendors = Nothing

            Trace.TraceError(ex.Message)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If

            connection.Close()
            connection.Dispose()
            command.Dispose()
        End Try

        Return vendors
    End Function

    ' ''' <summary>
    ' ''' Builds a standing order request, with its lines, from the current row of the reader
    ' ''' </summary>
    Protected Function LoadSORequest(ByVal DataReader As IDataReader) As StandingOrderRequest
        ' Works on the reader's current row, so the caller must already have called Read.
        ' CompanyId, Version and CreationUtcDateTime are converted directly with CInt and CDate,
        ' so a DBNull in those columns raises an error rather than a default.
        Dim CustomersManager As New DBManagerCustomers(MyBase.ConnString)
        Dim Request As New StandingOrderRequest
        Dim Result As New StandingOrderRequest

        Request.Id = DBManagerCommon.Cast(DataReader("StandingOrderRequestId"), TypeCode.Int32, False)
        Request.CreationUtcDateTime = CDate(DataReader("CreationUtcDateTime"))
        Request.CreatedBy = DBManagerCommon.Cast(DataReader("CreatedBy"), TypeCode.String, False).Trim
        Request.CompanyId = CInt(DataReader("CompanyId"))
        ' The customer is fetched through a separate manager built on the same connection string,
        ' which adds a lookup for each request loaded.
        Request.Customer = CustomersManager.GetThinCustomer(DataReader("CustomerId"))

        ' When RequestTypeId is DBNull, the property keeps whatever value a new
        ' StandingOrderRequest starts with.
        If Not DataReader("RequestTypeId") Is DBNull.Value Then
            Request.RequestTypeId = CInt(DataReader("RequestTypeId"))
        End If

        If Not DataReader("Reference") Is DBNull.Value Then
            Request.Reference = DBManagerCommon.Cast(DataReader("Reference"), TypeCode.String, False).Trim
        Else
            Request.Reference = String.Empty
        End If

        If Not DataReader("PONumber") Is DBNull.Value Then
            Request.PONumber = DBManagerCommon.Cast(DataReader("PONumber"), TypeCode.String, False).Trim
        Else
            Request.PONumber = String.Empty
        End If

        Request.Version = CInt(DataReader("Version"))

        ' ShippingDay and DueDay are read only if the reader's schema contains the column. This
        ' lets the loader serve queries whose result set lacks them, leaving the property as
        ' Nothing.
        If DataReader.GetSchemaTable().Select("ColumnName='ShippingDay'").Length > 0 Then
            If DataReader("ShippingDay") Is Nothing OrElse DataReader("ShippingDay") Is DBNull.Value Then
                Request.ShippingDay = Nothing
            Else
                Request.ShippingDay = DirectCast(DBManagerCommon.Cast(DataReader("ShippingDay"), TypeCode.Int32, False), Integer?)
            End If
        Else
            Request.ShippingDay = Nothing
        End If

        If DataReader.GetSchemaTable().Select("ColumnName='DueDay'").Length > 0 Then
            If DataReader("DueDay") Is Nothing OrElse DataReader("DueDay") Is DBNull.Value Then
                Request.DueDay = Nothing
            Else
                Request.DueDay = DirectCast(DBManagerCommon.Cast(DataReader("DueDay"), TypeCode.Int32, False), Integer?)
            End If
        Else
            Request.DueDay = Nothing
        End If

        If Not DataReader("ModificationUtcDateTime") Is DBNull.Value Then
            Request.ModificationUtcDateTime = CDate(DataReader("ModificationUtcDateTime"))
        Else
            Request.ModificationUtcDateTime = Nothing
        End If

        If Not DataReader("ModifiedBy") Is DBNull.Value Then
            Request.ModifiedBy = DBManagerCommon.Cast(DataReader("ModifiedBy"), TypeCode.String, False).Trim
        Else
            ' ModifiedBy becomes Nothing when null, whereas Reference, PONumber, Comments and Tags
            ' become String.Empty. Callers must check the two cases differently.
            Request.ModifiedBy = Nothing
        End If

        If Not DataReader("Comments") Is DBNull.Value Then
            Request.Comments = DBManagerCommon.Cast(DataReader("Comments"), TypeCode.String, False).Trim
        Else
            Request.Comments = String.Empty
        End If

        If Not DataReader("Tags") Is DBNull.Value Then
            Request.Tags = DBManagerCommon.Cast(DataReader("Tags"), TypeCode.String, False).Trim
        Else
            Request.Tags = String.Empty
        End If

        ' The returned object is produced from Request by BuildObjectFromBase. Lines are then set
        ' on that result, so they are attached to the object actually returned.
        Result = RuntimeObject.BuildObjectFromBase(Of StandingOrderRequest)(Request)
        ' Loading one request always runs a second query for its lines, using the id just read.
        Result.Lines = GetStandingOrderRequestLines(Result.Id)

        Return Result
    End Function

#End Region

#End Region

End Class

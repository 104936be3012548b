Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.Edi.DataAccess

Partial Public Class DataManagerAccounting
	Inherits DataManagerCommon

#Region "     -----   Debit Notes  -----"

	''' <summary>
	''' Reads and writes rows of tblAccountsPayables for debit notes and order freight charges, and
	''' reads flower and product order lines together with their payable lines. Debit notes are read
	''' and deleted only where POType is 3, and freight rows are written and updated with POType 4.
	''' Each writing method builds a text SQL statement by joining values into it and opens its own
	''' SqlConnection. It runs ExecuteNonQuery and returns a Boolean: an exception inside the Try
	''' becomes False, and Finally closes and disposes the connection. The list readers pass their
	''' SELECT to GetDataTable and then to SortTable, so sorting happens in memory and not in SQL.
	''' </summary>
	Public Function UpdateDebitNote(CreditId As Integer,
								   Reference As String,
								   DueDate As Date,
								   VendorId As Integer,
								   Amount As Single,
								   CreatedBy As String,
								   Comments As String) As Boolean
		Dim bln_Return As Boolean
		Dim str_SQL As String
		Dim dtc_SQL As New SqlConnection(con_SQLString)
		Dim dcm_SQL As New SqlCommand
		Dim strToday As String = Date.Today.ToShortDateString
		Dim vDate As String ''DueDate

		' The length test uses the trimmed text, but the cut keeps the first 20 characters of the
		' untrimmed value, so leading spaces still count toward the 20. A null Reference throws
		' here, before the Try, so the caller gets the exception instead of False.
		If Reference.Trim.Length > 20 Then Reference = Reference.Substring(0, 20)

		' Each text value goes through DataManagerGeneral.FormatSQLString and is then placed in
		' the statement with no quotes added here, so that helper's output forms the whole SQL
		' literal.
		Reference = DataManagerGeneral.FormatSQLString(Reference)
		CreatedBy = DataManagerGeneral.FormatSQLString(CreatedBy)
		Comments = DataManagerGeneral.FormatSQLString(Comments)
		' Writes the date as eight digits for year, month and day, followed by " 00:00". SQL
		' Server reads this form the same way under any language or DATEFORMAT setting, and the
		' time part of DueDate is dropped.
		vDate = DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00"
		vDate = DataManagerGeneral.FormatSQLString(vDate)
		' The amount is rounded to two decimals and later formatted with InvariantCulture, so the
		' decimal separator is always a dot. Under a comma-decimal culture a plain ToString would
		' put a comma into the SQL and split the value in two.
		Amount = Math.Round(Amount, 2)
		Try
			dtc_SQL.Open()
			dcm_SQL.Connection = dtc_SQL
			dcm_SQL.CommandType = CommandType.Text
			' The single due date is written to DueDate, DateReceived, DateClosed and InvoiceDate
			' alike. The row is chosen by AccountPayableId alone, with no POType condition.
			str_SQL = "UPDATE tblAccountsPayables SET "
			str_SQL &= " VendorId = " & VendorId.ToString
			str_SQL &= ", Reference = " & Reference
			str_SQL &= ", AmountToPay = " & Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
			str_SQL &= ", DueDate = " & vDate
			str_SQL &= ", DateReceived = " & vDate
			str_SQL &= ", DateClosed = " & vDate
			str_SQL &= ", InvoiceDate = " & vDate
			str_SQL &= ", ModifiedBy = " & CreatedBy
			str_SQL &= ", DateModified = GETDATE() "
			str_SQL &= ", Comments = " & Comments
			str_SQL &= " WHERE AccountPayableId = " & CreditId.ToString

			dcm_SQL.CommandText = str_SQL
			' The count of affected rows is ignored, so an id that matches no row still returns
			' True.
			dcm_SQL.ExecuteNonQuery()

			bln_Return = True
		Catch
			bln_Return = False
		Finally
			dtc_SQL.Close() : dcm_SQL.Dispose() : dtc_SQL.Dispose()
		End Try
		Return bln_Return
	End Function

	''' <summary>
	''' Adds one freight row with POType 4 and POId set to OrderId. Only success is returned, not
	''' the new id.
	''' </summary>
	Public Function InsertOrderFreight(OrderId As Integer,
									Invoice As String,
									Reference As String,
									DueDate As Date,
									VendorId As Integer,
									Amount As Single,
									CreatedBy As String,
									DateClosed As Date,
									Comments As String) As Boolean
		Dim bln_Return As Boolean
		Dim str_SQL As String
		Dim dtc_SQL As New SqlConnection(con_SQLString)
		Dim dcm_SQL As New SqlCommand
		Dim intDebitNoteId As Integer = -1
		Dim strErrorMessageId As String = ""
		Dim strToday As String
		Dim vDate As String ''DueDate

		' The id comes from GetNextID outside the Try, so any exception it throws reaches the
		' caller. The INSERT then writes this id explicitly into AccountPayableId.
		intDebitNoteId = GetNextID("tblAccountsPayables", "AccountPayableId")

		If Reference.Trim.Length > 20 Then Reference = Reference.Substring(0, 20)

		Invoice = DataManagerGeneral.FormatSQLString(Invoice)
		Reference = DataManagerGeneral.FormatSQLString(Reference)
		CreatedBy = DataManagerGeneral.FormatSQLString(CreatedBy)
		Comments = DataManagerGeneral.FormatSQLString(Comments)
		vDate = DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00"
		vDate = DataManagerGeneral.FormatSQLString(vDate)
		Amount = Math.Round(Amount, 2)

		Try
			dtc_SQL.Open()
			dcm_SQL.Connection = dtc_SQL
			dcm_SQL.CommandType = CommandType.Text

			str_SQL = "INSERT INTO tblAccountsPayables (AccountPayableId, POType, POId, VendorId, Invoice, Reference, DueDate, DateReceived, 
						AmountToPay, CreatedBy, DateCreated, DateClosed, Comments) VALUES "
			' DueDate and DateReceived both get vDate. DateClosed keeps its time, is written in
			' ISO 8601 form with a literal T and gets its own quotes here instead of going through
			' FormatSQLString. DateCreated comes from the server's GETDATE().
			str_SQL &= "(" & intDebitNoteId.ToString & ",4," & OrderId.ToString & "," & VendorId.ToString & "," & Invoice & "," & Reference & "," & vDate & "," & vDate & "," & Amount.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & CreatedBy & ", GETDATE(),'" & DateClosed.ToString("yyyy-MM-dd'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'," & Comments & ")"

			dcm_SQL.CommandText = str_SQL
			dcm_SQL.ExecuteNonQuery()

			bln_Return = True

		Catch ex As Exception
			intDebitNoteId = -1
			bln_Return = False
		Finally
			dtc_SQL.Close() : dcm_SQL.Dispose() : dtc_SQL.Dispose()
		End Try
		Return bln_Return
	End Function

	''' <summary>
	''' Updates freight rows by order and not by payable id, and also sets Invoice, which
	''' UpdateDebitNote does not touch.
	''' </summary>
	Public Function UpdateOrderFreight(OrderId As Integer,
								   Invoice As String,
								   Reference As String,
								   DueDate As Date,
								   VendorId As Integer,
								   Amount As Single,
								   CreatedBy As String,
								   Comments As String) As Boolean
		Dim bln_Return As Boolean
		Dim str_SQL As String
		Dim dtc_SQL As New SqlConnection(con_SQLString)
		Dim dcm_SQL As New SqlCommand
		Dim strToday As String = Date.Today.ToShortDateString
		Dim vDate As String ''DueDate

		If Reference.Trim.Length > 20 Then Reference = Reference.Substring(0, 20)

		Invoice = DataManagerGeneral.FormatSQLString(Invoice)
		Reference = DataManagerGeneral.FormatSQLString(Reference)
		CreatedBy = DataManagerGeneral.FormatSQLString(CreatedBy)
		Comments = DataManagerGeneral.FormatSQLString(Comments)
		vDate = DueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00"
		vDate = DataManagerGeneral.FormatSQLString(vDate)
		Amount = Math.Round(Amount, 2)
		Try
			dtc_SQL.Open()
			dcm_SQL.Connection = dtc_SQL
			dcm_SQL.CommandType = CommandType.Text
			str_SQL = "UPDATE tblAccountsPayables SET "
			str_SQL &= " VendorId = " & VendorId.ToString
			str_SQL &= ", Invoice = " & Invoice
			str_SQL &= ", Reference = " & Reference
			str_SQL &= ", AmountToPay = " & Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
			str_SQL &= ", DueDate = " & vDate
			str_SQL &= ", DateReceived = " & vDate
			str_SQL &= ", ModifiedBy = " & CreatedBy
			str_SQL &= ", DateModified = GETDATE() "
			str_SQL &= ", Comments = " & Comments
			' The key is POId plus POType 4, so every freight row of that order gets the same
			' values. Unlike UpdateDebitNote, DateClosed and InvoiceDate are left as they are.
			str_SQL &= " WHERE POId = " & OrderId.ToString
			str_SQL &= " AND POType = 4 "
			dcm_SQL.CommandText = str_SQL
			dcm_SQL.ExecuteNonQuery()
			bln_Return = True
		Catch
			bln_Return = False
		Finally
			dtc_SQL.Close() : dcm_SQL.Dispose() : dtc_SQL.Dispose()
		End Try
		Return bln_Return
	End Function

	Public Function GetDebitNote(CreditId As Integer) As DataTable
		Dim str_SQL As String

		str_SQL = "SELECT * "
		str_SQL &= " FROM tblAccountsPayables "
		' Because of the POType 3 condition, the id of a row of any other type returns an empty
		' table and not that row.
		str_SQL &= " WHERE AccountPayableId = " & CreditId.ToString
		str_SQL &= " AND POType = 3"

		Return GetDataTable(str_SQL)

	End Function

	Public Function GetDebitNotes(Reference As String, SortBy As String, SortMode As String) As DataTable
		Dim str_SQL As String
		Dim dtbTemporal As New DataTable

		str_SQL = "SELECT * "
		str_SQL &= " FROM qryAccountPayables WHERE POType = 3"
		' Reference is a contains-match with single quotes doubled. An empty Reference becomes
		' LIKE '%%', which matches every debit note whose Reference is not NULL.
		str_SQL &= " AND Reference LIKE '%" & Reference.Trim.Replace("'", "''") & "%'"

		dtbTemporal = GetDataTable(str_SQL)
		' The sort expression is SortBy and SortMode joined by a space; for example "DueDate" and
		' "DESC" give "DueDate DESC".
		Return SortTable(dtbTemporal, SortBy & " " & SortMode)
	End Function

	Public Function GetDebitNotes(VendorId As Integer, DateFrom As Date, DateTo As Date, GetPending As Boolean, SortBy As String, SortMode As String) As DataTable
		Dim str_SQL As String
		Dim dtbTemporal As New DataTable

		str_SQL = "SELECT * "
		str_SQL &= " FROM qryAccountPayables WHERE POType = 3"
		' With GetPending the date range is ignored and only rows with a positive Balance are
		' returned. Otherwise DueDate must fall between 00:00 on DateFrom and 23:59 on DateTo.
		If GetPending Then
			str_SQL &= " AND Balance > 0 "
		Else
			str_SQL &= " AND (DueDate BETWEEN '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
			str_SQL &= " AND '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59')"
		End If

		' A VendorId of -1 adds no vendor condition, so every vendor is returned.
		If Not VendorId = -1 Then
			str_SQL &= " AND VendorId = " & VendorId.ToString
		End If

		dtbTemporal = GetDataTable(str_SQL)
		Return SortTable(dtbTemporal, SortBy & " " & SortMode)
	End Function

	Private Shared Function SortTable(dtbSource As DataTable, SortExpression As String) As DataTable
		' A null table or a blank expression returns the input unchanged. When SortBy and SortMode
		' are both empty they give " ", which counts as blank.
		If dtbSource Is Nothing OrElse String.IsNullOrWhiteSpace(SortExpression) Then Return dtbSource
		dtbSource.DefaultView.Sort = SortExpression.Trim
		' ToTable copies the rows, in the view's order, into a new DataTable. The source table's
		' DefaultView keeps the sort that was set on it.
		Return dtbSource.DefaultView.ToTable()
	End Function

	Public Function DeleteDebitNote(CreditId As Integer) As Boolean
		Dim str_SQL As String
		Dim dtc_SQL As New SqlConnection(con_SQLString)
		Dim dcm_SQL As New SqlCommand
		Dim bln_Return As Boolean

		Try
			dtc_SQL.Open()
			dcm_SQL.Connection = dtc_SQL
			dcm_SQL.CommandType = CommandType.Text
			' Only a row that has POType 3 is deleted. As with the updates, an id that matches
			' nothing still returns True.
			str_SQL = "DELETE FROM tblAccountsPayables WHERE AccountPayableId = " & CreditId.ToString
			str_SQL &= " AND POType = 3"
			dcm_SQL.CommandText = str_SQL
			dcm_SQL.ExecuteNonQuery()

			bln_Return = True

		Catch
			bln_Return = False
		Finally
			dtc_SQL.Close() : dcm_SQL.Dispose() : dtc_SQL.Dispose()
		End Try

		Return bln_Return

	End Function

#End Region

	Public Function GetAccountingPayableLines(CompanyId As Integer, POId As Integer, ReferenceNumber As String, InvoiceNumber As String, VendorId As Integer, POType As POTypes, Status As AccountPayableAuditStatus, DueDateFrom As String, DueDateTo As String, ViewAllPendingForAllVendors As Boolean, SortParameterString As String) As DataTable
		' Single quotes are doubled in the four text filters because they are placed inside quoted
		' SQL literals below.
		ReferenceNumber = Replace(ReferenceNumber, "'", "''")
		InvoiceNumber = Replace(InvoiceNumber, "'", "''")
		DueDateFrom = Replace(DueDateFrom, "'", "''")
		DueDateTo = Replace(DueDateTo, "'", "''")

		' In the flower half, Amount is reduced by the cost of returned stems. For example, Amount
		' 100, CostPerUnit 0.5 and StemsReturned 20 give 90. NetStems with UnitsPerBox 25 and 4
		' Boxes gives 100 − 20 = 80.
		Dim str_Query As String = "SELECT DateReceived, DateClosed, CompanyId, VendorId, Vendor, POId, POTypeId, POType, Reference, InvoiceNumber, DueDate, DateReceived, POLineId, 
								 TypeId, GradeId, ColorId, VarietyId, Code, Name, BoxCode, Pack, Boxes, 
								 Stems, UnitsPerBox,  StemsPerBunch, CostUnit, CostPerUnit, Cost, (Amount - 
								 (CostPerUnit  * StemsReturned)) AS Amount, BoxesReceived, AccountPayableLineId, ExchangeRate, CurrencyCode, Currency, 
								 ReturnedUnits, AccountPayableId, AccountPayableInvoice, AccountPayableReference, InvoiceDate, AuditDateClosed, ReferenceCost, StemsReturned, (UnitsPerBox * Boxes) - StemsReturned AS NetStems 
								 FROM qryFlowerOrderLinesAndAccountPayableLines 
								 WHERE "

		' The all-vendor pending view ignores company, order, reference, invoice, vendor, type and
		' Status. It keeps only lines with no payable line, plus the date range, which applies
		' only when both dates are given; one date alone adds no filter.
		If ViewAllPendingForAllVendors Then
			str_Query &= "AccountPayableLineId IS NULL "
			str_Query += IIf(Not DueDateFrom = "" AndAlso Not DueDateTo = "", " AND (DueDate BETWEEN '" & DueDateFrom & " 00:00' AND '" & DueDateTo & " 23:59') ", "")
		Else
			' A value of -1 for POId, VendorId or POType, or "" for a text field, means no filter
			' for that field. Reference and invoice are prefix matches, and POType, an enum, goes
			' into the SQL as its numeric value.
			str_Query += "CompanyId = " + CompanyId.ToString +
					 IIf(Not POId = -1, " AND POId = " & POId.ToString, "") +
					 IIf(Not ReferenceNumber = "", " AND Reference LIKE '" & ReferenceNumber & "%'", "") +
					 IIf(Not InvoiceNumber = "", " AND AccountPayableInvoice LIKE '" & InvoiceNumber & "%'", "") +
					 IIf(Not VendorId = -1, " AND VendorId = " & VendorId.ToString, "") +
					 IIf(Not POType = -1, " AND POTypeId = " & POType, "") +
					 IIf(Not DueDateFrom = "" AndAlso Not DueDateTo = "", " AND (DueDate BETWEEN '" & DueDateFrom & " 00:00' AND '" & DueDateTo & " 23:59') ", "")

			' Status decides which lines come back. All, Closed and Open keep only lines that have
			' a payable line, split by whether AuditDateClosed is set. View_Pendings keeps only
			' lines without one, and any other value adds no condition.
			If Status = AccountPayableAuditStatus.All Then
				str_Query &= " AND AccountPayableLineId IS NOT NULL "
			ElseIf Status = AccountPayableAuditStatus.Closed Then
				str_Query &= " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NOT NULL "
			ElseIf Status = AccountPayableAuditStatus.Open Then
				str_Query &= " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NULL "
			ElseIf Status = AccountPayableAuditStatus.View_Pendings Then
				str_Query &= " AND AccountPayableLineId IS NULL "
			End If
		End If

		str_Query &= " UNION ALL "

		' UNION ALL needs both halves to list the same number of columns in the same order. The
		' product half therefore fills the columns it lacks with NULL and StemsReturned with 0,
		' which leaves its Amount and NetStems unreduced.
		str_Query &= " SELECT DateReceived, DateClosed, CompanyId, VendorId, Vendor, POId, POTypeId, POType, Reference, InvoiceNumber, DueDate, DateReceived, POLineId, 
									 NULL AS TypeId, NULL AS GradeId, NULL AS ColorId, NULL AS VarietyId, Code, Name, BoxCode, Pack, Boxes, 
								 Stems,UnitsPerBox, StemsPerBunch, CostUnit, CostPerUnit, Cost, Amount, BoxesReceived, AccountPayableLineId, ExchangeRate, CurrencyCode, Currency, 
								 ReturnedUnits, AccountPayableId, AccountPayableInvoice, AccountPayableReference, InvoiceDate, AuditDateClosed, ReferenceCost, 
								 0 AS StemsReturned, (UnitsPerBox * Boxes) - 0 AS NetStems
								 FROM qryProductOrderLinesAndAccountPayableLines 
								 WHERE "

		' This repeats the flower half's filters; a change to one WHERE must be made in the other
		' too, or the two halves return different sets.
		If ViewAllPendingForAllVendors Then
			str_Query &= "AccountPayableLineId IS NULL "
			str_Query += IIf(Not DueDateFrom = "" AndAlso Not DueDateTo = "", " AND (DueDate BETWEEN '" & DueDateFrom & " 00:00' AND '" & DueDateTo & " 23:59') ", "")
		Else
			str_Query += "CompanyId = " + CompanyId.ToString +
					 IIf(Not POId = -1, " AND POId = " & POId.ToString, "") +
					 IIf(Not ReferenceNumber = "", " AND Reference LIKE '" & ReferenceNumber & "%'", "") +
					 IIf(Not InvoiceNumber = "", " AND AccountPayableInvoice LIKE '" & InvoiceNumber & "%'", "") +
					 IIf(Not VendorId = -1, " AND VendorId = " & VendorId.ToString, "") +
					 IIf(Not POType = -1, " AND POTypeId = " & POType, "") +
					 IIf(Not DueDateFrom = "" AndAlso Not DueDateTo = "", " AND (DueDate BETWEEN '" & DueDateFrom & " 00:00' AND '" & DueDateTo & " 23:59') ", "")

			If Status = AccountPayableAuditStatus.All Then
				str_Query &= " AND AccountPayableLineId IS NOT NULL "
			ElseIf Status = AccountPayableAuditStatus.Closed Then
				str_Query &= " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NOT NULL "
			ElseIf Status = AccountPayableAuditStatus.Open Then
				str_Query &= " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NULL "
			ElseIf Status = AccountPayableAuditStatus.View_Pendings Then
				str_Query &= " AND AccountPayableLineId IS NULL "
			End If
		End If

		' Sorting is applied to the combined table in memory, so SortParameterString must name
		' columns of the result. A blank value keeps the order the database returned.
		Return SortTable(GetDataTable(str_Query, 600), SortParameterString)
	End Function

End Class

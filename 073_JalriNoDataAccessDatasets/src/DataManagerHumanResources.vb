Imports System.Data.SqlClient

Partial Public Class DataManagerHumanResources
    Inherits DataManagerCommon

    Public OvertimePolicy As Integer = 0

    ' value in hours over tottal hours before 
    ' overtime is calculated 
    Public DailyRegularTime As Single = 8
    Public OverTimeFactor As Single = 1.5
    Public DeductionTime As Single = 0.5
    Public DeductionLimitTime As Single = 4
    ''' <summary>
    ''' Rewrites the string in place through ByRef, turning it into a ready-to-append SQL literal.
    ''' An empty string (or Nothing, which VB's = treats as "") becomes the bare word NULL. Anything
    ''' else has each single quote swapped for a backtick and is wrapped in quotes, so O'Neil
    ''' becomes 'O`Neil'. Call it once per value: a second call on 'Ann' yields '`Ann`'.
    ''' </summary>
    Private Sub FormatToSQL(ByRef strVar As String)
        If strVar = "" Then
            strVar = "NULL"
        Else
            strVar = "'" & strVar.Replace("'", "`") & "'"
        End If
    End Sub
    ''' <summary>
    ''' Hands the connection string to the base class together with an empty second argument;
    ''' everything else is taken from the field initializers above.
    ''' </summary>
    Public Sub New(ConnectionString As String)
        MyBase.New(ConnectionString, "")
    End Sub
    ''' <summary>
    ''' Builds a sorted copy of a table by reading its rows through a DataView. SortBy is a column
    ''' name and SortMode is appended after a space, so "Name" and "DESC" give "Name DESC". Columns
    ''' are re-added by name only, so every column of the copy is a String column, and keys and
    ''' constraints are not carried over.
    ''' </summary>
    Private Function SortDataTable(ByVal objDt As DataTable _
                    , ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim objDv As New DataView(objDt)
        ' An empty SortMode leaves a trailing space, which the DataView reads as ascending order.
        objDv.Sort = SortBy & " " & SortMode

        Dim objDtRes As New DataTable

        '// Create columns
        With objDv.Table()
            For Each objDc As DataColumn In .Columns
                objDtRes.Columns.Add(objDc.ColumnName)
            Next
            ' Cached once because the copy has exactly the same columns in the same order as the
            ' source.
            Dim intMax As Integer = .Columns.Count

            '// Populate
            For Each objDr As DataRowView In objDv
                Dim objDrRes As DataRow = objDtRes.NewRow
                For i As Integer = 0 To intMax - 1
                    ' Values are copied by ordinal, which depends on the column order set up in
                    ' the loop above.
                    objDrRes(i) = objDr(i)
                Next
                objDtRes.Rows.Add(objDrRes)
            Next

        End With

        Return objDtRes

    End Function
    ''' <summary>
    ''' Rebuilds a comma-separated id list by parsing every entry as an Integer. For example, " 3,
    ''' 07 ,12" becomes "3,7,12". An empty entry or a non-numeric entry throws a FormatException,
    ''' and so does an empty Ids string, because Split returns a single empty part.
    ''' </summary>
    Private Function IntegerList(ByVal Ids As String) As String
        Dim parts() As String = Ids.Split(","c)
        For i As Integer = 0 To parts.Length - 1
            parts(i) = Integer.Parse(parts(i).Trim).ToString
        Next
        Return String.Join(",", parts)
    End Function
#Region "Employee"
    ''' <summary>
    ''' Searches the active employees of one company. SearchBy is compared with the number 0, so VB
    ''' converts it numerically: "0" searches first and last names, and any other number searches
    ''' EmployeeCode. Department "-1" means all departments; any other value is matched by name.
    ''' </summary>
    Public Function GetEmployees(ByVal CompanyId As Integer, ByVal SearchText As String, ByVal SearchBy As String, ByVal Department As String) As DataTable

        Dim strSQL As String = "SELECT EmployeeId, RTRIM(FirstName) + ' ' + RTRIM(LastName) AS Name,EmployeeCode as Code, Department " & _
                   " FROM qryEmployees"
        strSQL += " WHERE CompanyId = " & CompanyId.ToString

        ' Text that is only spaces passes this test but trims to nothing, so the LIKE pattern
        ' becomes '%%' and matches every non-null value.
        If SearchText <> "" Then
            If SearchBy = 0 Then ' Employee
                ' The parentheses keep the OR between the name columns from escaping the CompanyId
                ' condition. Doubling the quotes lets a name with an apostrophe match literally.
                strSQL += " AND ( FirstName LIKE '%" & SearchText.Trim.Replace("'", "''") & "%'"
                strSQL += " OR LastName LIKE '%" & SearchText.Trim.Replace("'", "''") & "%' )"
            Else
                strSQL += " AND EmployeeCode LIKE '%" & SearchText.Trim.Replace("'", "''") & "%'"
            End If

        End If
        If Department <> "-1" Then
            strSQL += " AND Department ='" & Department.Trim.Replace("'", "''") & "'"
        End If
        ' Only employees with no WorkEndDate are returned, that is, those still employed.
        strSQL += " AND WorkEndDate IS NULL"

        strSQL += " ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Short id-and-name list of one company's active employees, sorted by the combined name.
    ''' </summary>
    Public Function GetEmployees(ByVal CompanyId As Integer) As DataTable

        Dim strSQL As String = "SELECT EmployeeId, RTRIM(FirstName) + ' ' + RTRIM(LastName) AS Name FROM qryEmployees"
        strSQL += " WHERE CompanyId = " & CompanyId.ToString

        strSQL += " AND WorkEndDate IS NULL"

        strSQL += " ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' The derived table groups tblFarmHarvestZones by employee, block and variety. An employee
    ''' therefore appears once per distinct block and variety pair, not once per zone row.
    ''' </summary>
    Public Function GetBlocksEmployees(ByVal CompanyId As Integer) As DataTable


        Dim strSQL As String = "select qryEmployees.EmployeeId, RTRIM(qryEmployees.FirstName) + ' ' + RTRIM(qryEmployees.LastName) AS Name, employeeBlock.FarmHarvestBlockId,employeeBlock.FlowerVarietyId from qryEmployees INNER JOIN (select EmployeeId, FarmHarvestBlockId,FlowerVarietyId from tblFarmHarvestZones GROUP BY EmployeeId, FarmHarvestBlockId,FlowerVarietyId) as employeeBlock ON employeeBlock.EmployeeId = qryEmployees.EmployeeId"

        strSQL += " WHERE CompanyId = " & CompanyId.ToString

        strSQL += " AND WorkEndDate IS NULL"

        strSQL += " ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Unlike the other lists, this one has no WorkEndDate filter, so former employees are included
    ''' too.
    ''' </summary>
    Public Function GetAllEmployees(ByVal CompanyId As Integer) As DataTable

        Dim strSQL As String = "SELECT EmployeeId, RTRIM(FirstName) + ' ' + RTRIM(LastName) AS Name, EmployeeCode FROM qryEmployees"
        strSQL += " WHERE CompanyId = " & CompanyId.ToString

        strSQL += " ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' The join keeps only employees that have rows in tblFinalProductInventoryEmployees. GROUP BY
    ''' collapses their many inventory rows to one row per employee.
    ''' </summary>
    Public Function GetPackingEmployees(ByVal CompanyId As Integer) As DataTable


        Dim strSQL As String = " SELECT Tv1.EmployeeId,Tv1.FullName "
        strSQL += " FROM  tblEmployees Tv1"
        strSQL += " INNER JOIN tblFinalProductInventoryEmployees Tv2 ON Tv1.EmployeeId=tv2.EmployeeId"
        strSQL += " WHERE CompanyId = " & CompanyId.ToString
        strSQL += " GROUP BY Tv1.EmployeeId ,Tv1.FullName"
        strSQL += " ORDER BY FullName"
        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Same shape as GetPackingEmployees, but the join is against tblFlowersInventoryEmployees.
    ''' </summary>
    Public Function GetPackingEmployeesGuarde(ByVal CompanyId As Integer) As DataTable


        Dim strSQL As String = " SELECT Tv1.EmployeeId,Tv1.FullName "
        strSQL += " FROM  tblEmployees Tv1"
        strSQL += " INNER JOIN tblFlowersInventoryEmployees Tv2 ON Tv1.EmployeeId=tv2.EmployeeId"
        strSQL += " WHERE CompanyId = " & CompanyId.ToString
        strSQL += " GROUP BY Tv1.EmployeeId ,Tv1.FullName"
        strSQL += " ORDER BY FullName"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' A DepartmentId of -1 skips the department filter; any other value restricts the list to that
    ''' department.
    ''' </summary>
    Public Function GetEmployees(ByVal CompanyId As Integer, ByVal DepartmentId As Integer) As DataTable

        Dim strSQL As String = "SELECT EmployeeId, RTRIM(FirstName) + ' ' + RTRIM(LastName) AS Name FROM qryEmployees"
        strSQL += " WHERE CompanyId = " & CompanyId.ToString

        If DepartmentId <> -1 Then
            strSQL += " AND DepartmentId = " & DepartmentId.ToString
        End If

        strSQL += " AND WorkEndDate IS NULL"

        strSQL += " ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Active employees who have at least one attendance row dated today. The correlated subquery
    ''' returns a non-null EmployeeId only when such a row exists.
    ''' </summary>
    Public Function GetEmployeesCurrentlyWorking(ByVal CompanyId As Integer, ByVal DepartmentId As Integer) As DataTable

        Dim strSQL As String = "SELECT EmployeeId, RTRIM(FirstName) + ' ' + RTRIM(LastName) AS Name FROM qryEmployees"
        strSQL += " WHERE CompanyId = " & CompanyId.ToString

        If DepartmentId <> -1 Then
            strSQL += " AND DepartmentId = " & DepartmentId.ToString
        End If

        ' "Today" comes from the application machine's clock. The invariant yyyyMMdd format gives
        ' an eight-digit date string whose meaning does not depend on the locale.
        strSQL += " AND (SELECT TOP 1 EmployeeId FROM tblEmployeesDailyTimeAttendances WHERE WorkDate = '" & Now.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND tblEmployeesDailyTimeAttendances.EmployeeId = qryEmployees.EmployeeId) IS NOT NULL"

        strSQL += " AND WorkEndDate IS NULL"

        strSQL += " ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' The exclusion list goes through IntegerList, so only numeric ids reach the SQL. An empty
    ''' list throws there, before any query runs.
    ''' </summary>
    Public Function GetEmployees(ByVal CompanyId As Integer, ByVal DepartmentId As Integer, ByVal EmployeesExcluded As String) As DataTable

        Dim strSQL As String = "SELECT EmployeeId, RTRIM(FirstName) + ' ' + RTRIM(LastName) AS Name FROM qryEmployees"
        strSQL += " WHERE CompanyId = " & CompanyId.ToString

        If DepartmentId <> -1 Then
            strSQL += " AND DepartmentId = " & DepartmentId.ToString
        End If

        strSQL += " AND EmployeeId NOT IN (" & IntegerList(EmployeesExcluded) & ")"
        strSQL += " AND WorkEndDate IS NULL"

        strSQL += " ORDER BY Name"
        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Full employee rows, filtered by company and optionally by name, department and status, then
    ''' sorted. The join with tblemployees supplies the FullName used by the name filter.
    ''' </summary>
    Public Function GetEmployees(ByVal CompanyId As Integer _
        , ByVal DepartmentId As Integer _
        , ByVal StatusId As EmployeeStatus _
        , ByVal SortBy As String _
        , ByVal SortMode As String _
        , Optional ByVal Name As String = "") As DataTable

        Dim dt As DataTable
        Dim strSQL As String

        strSQL = " SELECT qr.* FROM qryEmployees qr"
        strSQL += " INNER JOIN tblemployees em ON(em.EmployeeId = qr.employeeId)"
        strSQL += " WHERE qr.CompanyId = " & CompanyId.ToString

        ' Filter by name
        If Name <> "" Then
            ' Quotes are doubled so that a name containing an apostrophe is matched literally.
            strSQL += "AND em.FullName LIKE '%" & Name.Replace("'", "''") & "%'"
        End If

        ' Filter by department 
        If DepartmentId <> -1 Then
            strSQL += " AND qr.DepartmentId = " & DepartmentId.ToString
        End If

        ' Active keeps rows without a WorkEndDate and Inactive keeps rows with one. Any other
        ' status adds no condition, so both kinds are returned.
        Select Case StatusId

            Case EmployeeStatus.Active

                strSQL += " AND qr.WorkEndDate IS NULL"

            Case EmployeeStatus.Inactive

                strSQL += " AND qr.WorkEndDate IS NOT NULL"

        End Select

        ' The text after ORDER BY is whatever OrderByClause builds from the two sort arguments.
        strSQL += " ORDER BY " & OrderByClause(SortBy, SortMode)

        dt = GetDataTable(strSQL)

        Return dt

    End Function

    ''' <summary>
    ''' Name search across all companies, with no status filter. An empty Name gives '%%', which
    ''' returns every employee with a non-null first or last name.
    ''' </summary>
    Public Function GetEmployees(ByVal SortBy As String _
    , ByVal SortMode As String, ByVal Name As String) As DataTable

        Dim dt As DataTable
        Dim strSQL As String = "SELECT * FROM qryEmployees WHERE"
        strSQL += " FirstName LIKE '%" & Replace(Name, "'", "''") & "%' OR LastName LIKE '%" & Replace(Name, "'", "''") & "%'"
        strSQL += " ORDER BY " & OrderByClause(SortBy, SortMode)

        dt = GetDataTable(strSQL)

        Return dt

    End Function


    ''' <summary>
    ''' Returns every column for one employee; an unknown id yields an empty table rather than an
    ''' error.
    ''' </summary>
    Public Function GetEmployee(ByVal Id As Integer) As DataTable

        Dim strSQL As String = "SELECT * FROM qryEmployees WHERE EmployeeId = " & Id.ToString

        Return GetDataTable(strSQL)

    End Function

    ''' <summary>
    ''' Rows come back in Id order, which matches the Id values that InsertEmployee stores for each
    ''' dependent.
    ''' </summary>
    Public Function GetEmployeeDependents(ByVal Id As Integer) As DataTable

        Dim strSQL As String = "SELECT * FROM tblEmployeesAndDependents WHERE EmployeeId = " & Id.ToString
        strSQL += " ORDER BY Id"

        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Ordered by Id, matching the ids supplied per contact when the employee was inserted.
    ''' </summary>
    Public Function GetEmployeeContacts(ByVal Id As Integer) As DataTable

        Dim strSQL As String = "SELECT * FROM tblEmployeesAndContacts WHERE EmployeeId = " & Id.ToString
        strSQL += " ORDER BY Id"

        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Reads the insurance view for one employee, ordered by InsuranceId.
    ''' </summary>
    Public Function GetEmployeeInsurances(ByVal Id As Integer) As DataTable

        Dim strSQL As String = "SELECT * FROM qryEmployeesAndInsurances WHERE EmployeeId = " & Id.ToString
        strSQL += " ORDER BY InsuranceId"
        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Reads the retirement view for one employee, ordered by RetirementId.
    ''' </summary>
    Public Function GetEmployeeRetirements(ByVal Id As Integer) As DataTable

        Dim strSQL As String = "SELECT * FROM qryEmployeesAndRetirements WHERE EmployeeId = " & Id.ToString
        strSQL += " ORDER BY RetirementId"
        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Filters on WorkEndDate alone, across all companies: Active means it is null and Inactive
    ''' means it is set.
    ''' </summary>
    Public Function GetEmployeesByStatus _
        (ByVal EmployeeStatus As DataManagerHumanResources.EmployeeStatus) As DataTable

        Dim strSQL As String
        Dim dt As New DataTable

        strSQL = "SELECT EmployeeId, RTRIM(FirstName) + ' ' + RTRIM(LastName) AS Name" & _
                " FROM qryEmployees WHERE "

        Select Case EmployeeStatus

            Case DataManagerHumanResources.EmployeeStatus.Active

                strSQL += "WorkEndDate IS NULL"

            Case DataManagerHumanResources.EmployeeStatus.Inactive

                strSQL += "NOT WorkEndDate IS NULL"

        End Select


        strSQL += " ORDER BY Name"
        dt = GetDataTable(strSQL)

        Return dt

    End Function


    ''' <summary>
    ''' Exact match on the code, with quotes doubled. The table may hold zero, one or several
    ''' EmployeeId rows, so callers check the row count.
    ''' </summary>
    Public Function GetEmployeesByEmployeeCode _
        (ByVal EmployeeCode As String) As DataTable

        Dim strSQL As String
        Dim dt As DataTable

        strSQL = "SELECT EmployeeId FROM qryEmployees WHERE EmployeeCode = '" & EmployeeCode.Replace("'", "''") & "'"

        dt = GetDataTable(strSQL)

        Return dt

    End Function

    ''' <summary>
    ''' Exact match on EmployeeKey, read straight from tblEmployees rather than the view.
    ''' </summary>
    Public Function GetEmployeesByEmployeeKey _
        (ByVal EmployeeKey As String) As DataTable
        Dim strSQL As String
        Dim dt As DataTable

        strSQL = "SELECT EmployeeId FROM tblEmployees WHERE EmployeeKey = '" & EmployeeKey.Replace("'", "''") & "'"

        dt = GetDataTable(strSQL)

        Return dt
    End Function

    ''' <summary>
    ''' Inserts an employee and its dependents, contacts, insurances and retirements inside one
    ''' transaction. It returns True only after the commit. On any exception it rolls back and
    ''' returns False, and the exception does not propagate. EmployeeId receives the new id as soon
    ''' as GetNextID returns, so after a False result it may hold an id whose row was rolled back.
    ''' </summary>
    Public Function InsertEmployee(ByRef EmployeeId As Integer _
                                    , ByVal CompanyId As Integer _
                                    , ByVal CreatedBy As String _
                                    , ByVal Dependents() As Dependents _
                                    , ByVal Contacts() As Contacts _
                                    , ByVal FirstName As String _
                                    , ByVal LastName As String _
                                    , ByVal Sex As Integer _
                                    , ByVal SocialSecurity As String _
                                    , ByVal LicenseNumber As String _
                                    , ByVal BirthDate As String _
                                    , ByVal EmploymentDate As String _
                                    , ByVal WorkEndDate As String _
                                    , ByVal DepartmentId As Integer _
                                    , ByVal JobTitle As String _
                                    , ByVal EmploymentStatusId As Integer _
                                    , ByVal SalaryTypeId As Integer _
                                    , ByVal Salary As Single _
                                    , ByVal CountryOfOrigin As String _
                                    , ByVal ImmigrationStatusId As Integer _
                                    , ByVal VisaIssueDate As String _
                                    , ByVal VisaExpirationDate As String _
                                    , ByVal Address As String _
                                    , ByVal State As String _
                                    , ByVal City As String _
                                    , ByVal PhoneHome As String _
                                    , ByVal ZipCode As String _
                                    , ByVal Email As String _
                                    , ByVal MaritalStatus As String _
                                    , ByVal FirstLanguage As String _
                                    , ByVal SecondLanguage As String _
                                    , ByVal Race As String _
                                    , ByVal Religion As String _
                                    , ByVal Comments As String _
                                    , ByVal StudyLevelId As Integer _
                                    , ByVal Major As String _
                                    , ByVal Training As String _
                                    , ByVal arrInsurances() As Integer _
                                    , ByVal arrRetirementId() As Integer _
                                    , ByVal arrEmployeeCont() As Single _
                                    , ByVal arrEmployeeContType() As Integer _
                                    , ByVal EmployeeCode As String _
                                    , ByVal EmployeeKey As String _
                                    ) As Boolean

        ' Today's date in eight-digit invariant form, quoted by FormatToSQL below and stored as
        ' DateCreated.
        Dim strDtToday As String = Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        Dim blnResult As Boolean
        Dim strSQL As String

        Dim dtb As New SqlConnection(conString)
        Dim dcm As New SqlCommand
        Dim dtr As SqlTransaction

        ' Plain text fields are turned into literals up front. The fields that use "-1" as a
        ' no-selection marker are formatted later, only after that check, because formatting first
        ' would turn "-1" into '-1' and the check would never match.
        FormatToSQL(strDtToday)
        FormatToSQL(CreatedBy)
        FormatToSQL(FirstName)
        FormatToSQL(LastName)
        FormatToSQL(SocialSecurity)
        FormatToSQL(LicenseNumber)
        FormatToSQL(JobTitle)

        FormatToSQL(Address)
        FormatToSQL(City)
        FormatToSQL(PhoneHome)
        FormatToSQL(ZipCode)
        FormatToSQL(Email)
        FormatToSQL(Comments)
        FormatToSQL(Major)
        FormatToSQL(Training)

        FormatToSQL(BirthDate)
        FormatToSQL(EmploymentDate)
        FormatToSQL(WorkEndDate)

        FormatToSQL(VisaIssueDate)
        FormatToSQL(VisaExpirationDate)

        ' An empty code or key becomes NULL here.
        FormatToSQL(EmployeeCode)
        FormatToSQL(EmployeeKey)

        Try

            dtb.Open()
            dtr = dtb.BeginTransaction

            dcm.Connection = dtb
            dcm.CommandType = CommandType.Text
            dcm.Transaction = dtr

            ' get new employee id
            EmployeeId = GetNextID("tblEmployees", "EmployeeId")

            ' insert into table
            strSQL = "INSERT INTO tblEmployees (CompanyId, EmployeeId, FirstName, LastName, Sex, SocialSecurity"
            strSQL += ", LicenseNumber, BirthDate, EmploymentDate, WorkEndDate, DepartmentId, JobTitle"
            strSQL += ", EmploymentStatusId, SalaryTypeId, Salary, CountryOfOrigin, ImmigrationStatusId, VisaIssueDate, VisaExpirationDate"
            strSQL += ", Address, State, City, PhoneHome, ZipCode, Email, MaritalStatus, FirstLanguage"
            strSQL += ", SecondLanguage, Race, Religion, Comments, CreatedBy, DateCreated, Major, Training, StudyLevelId, EmployeeCode, EmployeeKey) VALUES "

            strSQL += "(" & CompanyId.ToString & "," & EmployeeId.ToString & "," & FirstName & "," & LastName
            ' A Sex value of -1 is stored as NULL.
            strSQL += "," + IIf(Sex.ToString = -1, "NULL", Sex.ToString) + "," + SocialSecurity _
                    + "," + LicenseNumber + "," + BirthDate
            strSQL += "," & EmploymentDate & "," & WorkEndDate & "," & DepartmentId.ToString & "," & JobTitle

            ' Invariant culture keeps the decimal point as "." whatever the machine's locale, so
            ' 1234.5 is written as 1234.5 and not 1234,5.
            strSQL += "," & EmploymentStatusId.ToString & "," & SalaryTypeId.ToString & "," & Salary.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            ' "-1" means nothing was chosen and is stored as NULL; any other value is quoted here.
            If CountryOfOrigin.ToString = "-1" Then
                strSQL += "NULL,"
            Else
                FormatToSQL(CountryOfOrigin)
                strSQL += CountryOfOrigin.ToString & ","
            End If
            If ImmigrationStatusId.ToString = "-1" Then
                strSQL += "NULL,"
            Else
                strSQL += ImmigrationStatusId.ToString & ","
            End If
            strSQL += VisaIssueDate & "," & VisaExpirationDate
            strSQL += "," & Address & ","
            If State.ToString = "-1" Then
                strSQL += "NULL,"
            Else
                FormatToSQL(State)
                strSQL += State & ","
            End If
            strSQL += City & "," & PhoneHome & "," & ZipCode & "," & Email & ","
            If MaritalStatus.ToString = "-1" Then
                strSQL += "NULL,"
            Else
                FormatToSQL(MaritalStatus)
                strSQL += MaritalStatus & ","
            End If

            If FirstLanguage.ToString = "-1" Then
                strSQL += "NULL,"
            Else
                FormatToSQL(FirstLanguage)
                strSQL += FirstLanguage & ","
            End If

            If SecondLanguage.ToString = "-1" Then
                strSQL += "NULL,"
            Else
                FormatToSQL(SecondLanguage)
                strSQL += SecondLanguage & ","
            End If

            If Race.ToString = "-1" Then
                strSQL += "NULL,"
            Else
                FormatToSQL(Race)
                strSQL += Race.ToString & ","
            End If
            If Religion.ToString = "-1" Then
                strSQL += "NULL,"
            Else
                FormatToSQL(Religion)
                strSQL += Religion & ","
            End If


            strSQL += Comments & "," & CreatedBy & "," & strDtToday & "," & Major & "," & Training & ","

            ' For StudyLevelId the no-selection marker is 0, not -1, and it maps to NULL.
            If StudyLevelId.ToString = "0" Then
                strSQL += "NULL,"
            Else
                strSQL += StudyLevelId.ToString & ","
            End If

            ' When ValidateCompanyEmployee is True, the supplied code is replaced by "T" followed
            ' by the new id. For id 42 that gives 'T42'.
            If ValidateCompanyEmployee() Then
                EmployeeCode = "'" & "T" & EmployeeId & "'"
                strSQL += EmployeeCode & ","
            Else
                strSQL += EmployeeCode & ","
            End If

            If EmployeeKey.ToString <> "" Then
                strSQL += EmployeeKey & ")"
            Else
                strSQL += "NULL)"
            End If

            ' The employee row is written first so that the child rows inserted next can refer to
            ' an existing EmployeeId.
            dcm.CommandText = strSQL
            dcm.ExecuteNonQuery()
            Dim i As Integer
            ' insert dependents
            If Not Dependents Is Nothing Then
                ' FormatToSQL rewrites the fields of the caller's Dependents elements in place.
                ' Passing the same array to a second call would quote its values twice. Each row's
                ' Id is taken from the caller, not generated.
                For i = 0 To Dependents.Length - 1

                    FormatToSQL(Dependents(i).Name)
                    FormatToSQL(Dependents(i).Relationship)
                    FormatToSQL(Dependents(i).BirthDate)
                    FormatToSQL(Dependents(i).SocialSecurity)

                    strSQL = "INSERT INTO tblEmployeesAndDependents (Id, EmployeeId, Name, Relationship, Sex, BirthDate, SocialSecurity) VALUES "
                    strSQL += "(" & Dependents(i).id.ToString & "," & EmployeeId.ToString & "," & Dependents(i).Name
                    ' As with the employee, a dependent Sex of -1 is stored as NULL.
                    strSQL += "," + Dependents(i).Relationship + "," + IIf(Dependents(i).Sex.ToString = -1, "NULL", Dependents(i).Sex.ToString) + "," + Dependents(i).BirthDate + "," + Dependents(i).SocialSecurity + ")"

                    dcm.CommandText = strSQL
                    dcm.ExecuteNonQuery()

                Next
            End If

            ' insert contacts
            If Not Contacts Is Nothing Then
                ' Contacts follow the same pattern as dependents. Their fields are rewritten in
                ' place, and each row's Id comes from the caller.
                For i = 0 To Contacts.Length - 1

                    FormatToSQL(Contacts(i).Name)
                    FormatToSQL(Contacts(i).Relationship)
                    FormatToSQL(Contacts(i).Phone)
                    FormatToSQL(Contacts(i).Address)


                    strSQL = "INSERT INTO tblEmployeesAndContacts (Id, EmployeeId, Name, Relationship, Phone, Address) VALUES "
                    strSQL += "(" & Contacts(i).id.ToString & "," & EmployeeId.ToString & "," & Contacts(i).Name
                    strSQL += "," & Contacts(i).Relationship & "," & Contacts(i).Phone & "," & Contacts(i).Address & ")"

                    dcm.CommandText = strSQL
                    dcm.ExecuteNonQuery()

                Next
            End If

            ' insert insurances

            If Not arrInsurances Is Nothing Then
                ' Writes one link row per insurance id; an empty array inserts nothing.
                For i = 0 To arrInsurances.Length - 1
                    strSQL = "INSERT INTO tblEmployeesAndInsurances (EmployeeId, InsuranceId) VALUES "
                    strSQL += "(" & EmployeeId.ToString & "," & arrInsurances(i).ToString & ")"

                    dcm.CommandText = strSQL
                    dcm.ExecuteNonQuery()

                Next
            End If

            ' insert retirements

            If Not arrRetirementId Is Nothing Then
                ' arrEmployeeCont and arrEmployeeContType are read at the same index as
                ' arrRetirementId. If either is shorter, an exception is thrown, the whole insert
                ' rolls back and the result is False.
                For i = 0 To arrRetirementId.Length - 1

                    strSQL = "INSERT INTO tblEmployeesAndRetirements (EmployeeId, RetirementId, EmployeeContribution, EmployeeContType) VALUES "
                    strSQL += "(" & EmployeeId.ToString & "," & arrRetirementId(i).ToString & "," & arrEmployeeCont(i).ToString(System.Globalization.CultureInfo.InvariantCulture) _
                                & "," & arrEmployeeContType(i).ToString & ")"
                    dcm.CommandText = strSQL
                    dcm.ExecuteNonQuery()

                Next
            End If


            ' The commit happens only after every statement above has succeeded, so the employee
            ' and all its child rows are saved together or not at all.
            dtr.Commit()
            blnResult = True


        Catch ex As Exception

            ' Undoes every statement that ran in the transaction. The caller learns only that the
            ' insert failed, not why.
            If dtr IsNot Nothing Then dtr.Rollback()
            blnResult = False

        Finally

            ' Runs on both success and failure, so the connection, transaction and command are
            ' always closed and disposed.
            dtb.Close()
            If dtr IsNot Nothing Then dtr.Dispose()
            dcm.Dispose()
            dtb.Dispose()

        End Try

        Return blnResult

    End Function
#End Region

End Class

' Builds SQL text or stored-procedure calls for employee roles, payroll labor imports, employee
' lists read from other schemas, absence reports and employee updates. Reads go through the
' inherited GetDataTable, and each write opens its own SqlConnection. Every caller-supplied sort
' expression passes through OrderByClause, which rejects anything that is not a column list before
' it is appended. Role switching and the two employee updates wrap their statements in a
' transaction; labor import and absence saving do not. An absence history row is written only
' after the main absence procedure's connection has closed.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports JalriNo.BusinessEntities

Partial Public Class DataManagerHumanResources
    Inherits DataManagerCommon
#Region "Structs"

    ''' <summary>
    ''' All is -1, outside the Opened and Closed values, so it can mean "no status filter".
    ''' </summary>
    Public Enum AbsenceStatus As Integer
        All = -1
        Opened = 1
        Closed = 2
    End Enum

    Public Structure Contacts
        Public id As Integer
        Public Name As String
        Public Relationship As String
        Public Phone As String
        Public Address As String
    End Structure

    ''' <summary>
    ''' BirthDate is kept as a String rather than a DateTime, so callers format and parse it
    ''' themselves.
    ''' </summary>
    Public Structure Dependents
        Public id As Integer
        Public Name As String
        Public Relationship As String
        Public Sex As Integer
        Public BirthDate As String
        Public SocialSecurity As String
    End Structure

    ''' <summary>
    ''' Holds one employee's in and out times for a work date, together with the salary, overtime
    ''' and deduction settings carried with that day.
    ''' </summary>
    Public Structure EmployeeDailyTimes
        Public EmployeeId As Integer
        Public EmployeeFirstName As String
        Public EmployeeLastName As String
        Public DateIn As DateTime
        Public DateOut As DateTime
        Public HoursWorked As Single
        Public Salary As Single
        Public WorkDate As DateTime
        Public OvertimePolicy As Integer
        Public DailyRegularTime As Single
        Public OverTimeFactor As Single
        Public DeductionTime As Single
        Public DeductionLimitTime As Single
    End Structure

    ''' <summary>
    ''' Status of the employees.
    ''' </summary>
    Public Enum EmployeeStatus As Integer
        ''' <summary>
        ''' GetEmployees maps Active to a null WorkEndDate and Inactive to a non-null one; All
        ''' matches neither branch and adds no end-date filter.
        ''' </summary>
        Active = 0
        Inactive = 1
        All = 2
    End Enum

    Public Enum OvertimeApplicationMode As Integer
        Daily = 0
        Weekly = 1
    End Enum

    ''' <summary>
    ''' Time totals are Decimal while the people counts are Integer.
    ''' </summary>
    Public Structure OvertimeSummary
        Public TotalTime As Decimal
        Public TotalRegularTime As Decimal
        Public TotalOvertime As Decimal
        Public TotalPeople As Integer
        Public PeopleOnOvertime As Integer
    End Structure

    Public Structure PayrollsHourly
        Public EmployeeId As Integer
        Public Salary As Single
        Public HoursWorked As Single
        Public VacationHours As Single
        Public Bonus As Single
        Public Overtime As Single
        Public OvertimeFactor As Single
        Public DoubleTime As Single
        Public DoubleTimeFactor As Single
        ''' <summary>
        ''' PaymentType uses the enum declared on DataManagerProduction.
        ''' </summary>
        Public PaymentType As DataManagerProduction.PaymentTypes
    End Structure

#End Region

#Region "Employees Roles"
    ''' <summary>
    ''' Returns one page of active employees for a role type: those holding the role and those with
    ''' no row for it at all, merged with UNION into a temp table whose identity column numbers the
    ''' sorted rows.
    ''' </summary>
    Public Function GetEmployeesRoleAndNoRole(ByVal EmployeeRoleTypeId As Integer?, ByVal SearchText As String, ByVal SortBy As String, ByVal SortMode As String, ByVal ItemsPerPage As Integer,
                                    ByVal PageNumber As Integer) As DataTable
        Dim dt As DataTable
        Dim SQL As String = ""
        Dim SQLWhere As String = ""


        ' IndexId is filled by IDENTITY in ORDER BY order during the insert, which is what makes
        ' the later page range by IndexId match the requested sort.
        SQL += " CREATE TABLE #tempTblEmployeeRoles (IndexId int IDENTITY (1, 1) NOT NULL, TotalItems int NULL, "
        SQL += " EmployeeId int, "
        SQL += " EmployeeCode varchar(20), "
        SQL += " FullName varchar(100), "
        SQL += " DateCreated smalldatetime, "
        SQL += " EmployeeRoleTypeId int, "
        SQL += " Code int, "
        SQL += " EmployeeRoleType varchar(100), "
        SQL += " IsActive bit "
        SQL += " ) "
        SQL += " INSERT INTO #tempTblEmployeeRoles"
        SQL += " SELECT * FROM ( "
        SQL += " (SELECT NULL AS TotalItems, EmployeeId, EmployeeCode, FullName, DateCreated, EmployeeRoleTypeId, EmployeeRoleCode Code, "
        SQL += " CASE "
        ' An inactive role keeps its row, but its role type name is blanked so it reads like no
        ' role.
        SQL += " WHEN IsActive = 0 THEN NULL "
        SQL += " ELSE EmployeeRoleType "
        SQL += " END EmployeeRoleType, "
        SQL += " IsActive "
        SQL += " FROM qryEmployeesAndRoles WHERE WorkEndDate IS NULL "
        SQL += " AND EmployeeRoleTypeId = " & EmployeeRoleTypeId.ToString & ") "
        SQL += " UNION "
        ' The LEFT JOIN with rol.EmployeeRoleId IS NULL keeps only employees that have no row at
        ' all for this role type.
        SQL += " (SELECT NULL AS TotalItems, emp.EmployeeId, emp.EmployeeCode, emp.FullName, emp.DateCreated, rol.EmployeeRoleTypeId, NULL EmployeeRoleType, NULL Code, rol.IsActive "
        SQL += " FROM "
        SQL += " dbo.tblEmployees emp "
        SQL += " LEFT OUTER JOIN dbo.tblEmployeesRoles rol "
        SQL += " ON "
        SQL += " rol.EmployeeId = emp.EmployeeId AND rol.EmployeeRoleTypeId = " & EmployeeRoleTypeId.ToString & " "
        SQL += " WHERE rol.EmployeeRoleId IS NULL "
        SQL += " AND WorkEndDate IS NULL) "
        SQL += " ) SUBTABLE "
        ' The search applies to the union as a whole, so it filters both role holders and
        ' non-holders; quotes are doubled before the text goes into the LIKE pattern.
        If SearchText <> "" Then
            SQLWhere += "WHERE"
            SQLWhere += "("
            SQLWhere += " FullName LIKE '%" & SearchText.Replace("'", "''") & "%' "
            SQLWhere += ") "
        End If
        SQL += SQLWhere
        SQL += "ORDER BY " & OrderByClause(SortBy, SortMode)


        ' Only the first row of the page gets TotalItems, set to the highest IndexId, which equals
        ' the number of matching rows; the other rows keep NULL.
        SQL += " UPDATE #tempTblEmployeeRoles SET "
        SQL += " TotalItems = (SELECT MAX(IndexId) FROM #tempTblEmployeeRoles) "
        SQL += " WHERE IndexId = " & ((PageNumber - 1) * ItemsPerPage + 1)
        SQL += " SELECT * FROM #tempTblEmployeeRoles "
        ' With PageNumber 3 and ItemsPerPage 20 the range is IndexId 41 to 60, and row 41 carries
        ' TotalItems.
        SQL += " WHERE IndexId >= " & ((PageNumber - 1) * ItemsPerPage + 1) & " AND IndexId <= " & ((PageNumber - 1) * ItemsPerPage + ItemsPerPage)

        dt = GetDataTable(SQL)

        Return dt
    End Function

    ''' <summary>
    ''' Lists every code assigned for a role type, active or not, in ascending order.
    ''' </summary>
    Public Function GetEmployeesRoleCodes(ByVal EmployeeRoleTypeId As Integer) As DataTable
        Dim SQL As String = ""

        SQL += " SELECT Code FROM tblEmployeesRoles "
        SQL += " WHERE 1=1 "
        SQL += " AND Code IS NOT NULL "
        SQL += " AND EmployeeRoleTypeId = " & EmployeeRoleTypeId.ToString & " "
        SQL += " ORDER BY Code ASC "

        Return GetDataTable(SQL)

    End Function
    ''' <summary>
    ''' Same filter as GetEmployeesRoleCodes but limited to active rows and returning all columns.
    ''' </summary>
    Public Function GetEmployeesRoleCodesActive(ByVal EmployeeRoleTypeId As Integer) As DataTable
        Dim SQL As String = ""

        SQL += " SELECT * FROM tblEmployeesRoles "
        SQL += " WHERE 1=1 "
        SQL += " AND Code IS NOT NULL "
        SQL += " AND IsActive = 1 "
        SQL += " AND EmployeeRoleTypeId = " & EmployeeRoleTypeId.ToString & " "
        SQL += " ORDER BY Code ASC "

        Return GetDataTable(SQL)

    End Function
    ''' <summary>
    ''' When EmployeeRoleCodeNotNull is True, role holders without a code are excluded.
    ''' </summary>
    Public Function GetActivatedEmployeeRoles(ByVal EmployeeRoleTypeId As Integer, ByVal SortBy As String, ByVal SortMode As String, Optional ByVal EmployeeRoleCodeNotNull As Boolean = False) As DataTable
        Dim SQL As String = ""
        Dim SQLWhere As String = ""
        SQL = " SELECT * FROM qryEmployeesAndRoles WHERE EmployeeRoleTypeId = " & EmployeeRoleTypeId.ToString
        SQL += " AND IsActive = 1"
        If EmployeeRoleCodeNotNull Then SQL += " AND EmployeeRoleCode IS NOT NULL "
        SQL += SQLWhere
        SQL += " ORDER BY " & OrderByClause(SortBy, SortMode)

        Return GetDataTable(SQL)

    End Function

    Public Function GetEmployeeByEmployeeRoleId(ByVal EmployeeRoleId As Integer)
        Dim dt As DataTable
        Dim SQL As String = ""
        Dim SQLWhere As String = ""
        SQL = " SELECT * FROM qryEmployeesAndRoles WHERE EmployeeRoleId = " & EmployeeRoleId.ToString
        dt = GetDataTable(SQL)

        Return dt
    End Function

    ''' <summary>
    ''' Activates or deactivates an employee's role inside one transaction. Activate runs only when
    ''' Code is above zero; any other Action, or Activate with a nonpositive Code, commits without
    ''' changes.
    ''' </summary>
    Public Sub SwitchEmployeeRoleStatus(ByVal EmployeeId As Integer, ByVal EmployeeRoleTypeId As Integer, ByVal Code As Integer, ByVal Action As String)
        Dim SQL As String
        Dim conn As New SqlConnection(mvConnectionString)
        Dim cmd As New SqlCommand
        conn.Open()
        cmd.Connection = conn
        Dim tran As SqlTransaction = conn.BeginTransaction
        cmd.Transaction = tran
        Try
            Dim Count As Integer
            ' The count decides between inserting a new role row and reactivating an existing one,
            ' so an employee never gets a second row for the same role type from here.
            If Action = "Activate" And Code > 0 Then
                'Insertando o activando
                SQL = "SELECT COUNT(*) FROM tblEmployeesRoles WHERE EmployeeId = " & EmployeeId.ToString & " AND  EmployeeRoleTypeId = " & EmployeeRoleTypeId.ToString
                cmd.CommandText = SQL
                Count = cmd.ExecuteScalar
                If Count <= 0 Then
                    'Insertando
                    SQL = "INSERT INTO tblEmployeesRoles (EmployeeId, EmployeeRoleTypeId, DateCreated, Code, IsActive) VALUES (" & EmployeeId.ToString & ", " & EmployeeRoleTypeId.ToString & ", GETDATE(), " & Code.ToString & ",1)"
                Else
                    'Activando
                    SQL = " UPDATE tblEmployeesRoles " & _
                        " SET Code = " & Code.ToString & " , DateModified = GETDATE() " & _
                        " , IsActive = 1 " & _
                        " WHERE EmployeeRoleTypeId = " & EmployeeRoleTypeId.ToString & " " & _
                        " AND EmployeeId = " & EmployeeId.ToString
                End If
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()
            ElseIf Action = "Inactivate" Then
                'Inactivando
                SQL = " UPDATE tblEmployeesRoles " & _
                    " SET IsActive = 0 " & _
                    " , Code = NULL " & _
                    " WHERE EmployeeId = " & EmployeeId.ToString & " AND  EmployeeRoleTypeId = " & EmployeeRoleTypeId.ToString
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()


                ' The row is deleted only when the employee has no harvest receptions; otherwise
                ' it stays as the inactive, code-less row written above.
                SQL = "SELECT COUNT(*) FROM tblFarmHarvestReceptions WHERE EmployeeId = " & EmployeeId.ToString & " "
                cmd.CommandText = SQL
                Count = cmd.ExecuteScalar
                If Count <= 0 Then
                    SQL = " DELETE FROM tblEmployeesRoles " & _
                       " WHERE EmployeeId = " & EmployeeId.ToString & " AND  EmployeeRoleTypeId = " & EmployeeRoleTypeId.ToString
                    cmd.CommandText = SQL
                    cmd.ExecuteNonQuery()
                End If
            End If
            tran.Commit()
        Catch ex As Exception
            ' Any failed statement rolls back the whole switch, including an insert or update that
            ' already ran, and the exception is rethrown.
            tran.Rollback()
            Throw ex
        Finally
            conn.Close()
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Sub
#End Region

#Region "Save Employes Labor"
    ''' <summary>
    ''' Inserts one tblLaborEmployees row per DataRow. There is no transaction, so rows inserted
    ''' before a failure stay in the table; a Nothing table inserts nothing.
    ''' </summary>
    Public Sub SaveEmployeesLabor(ByRef dtEmployeesLabor As DataTable)

        Dim SQL As String
        Dim conn As New SqlConnection(mvConnectionString)
        Dim cmd As New SqlCommand

        Try
            conn.Open()
            cmd.Connection = conn

            If Not dtEmployeesLabor Is Nothing Then
                ''Agregando
                For Each row As DataRow In dtEmployeesLabor.Rows
                    ' Name, company, earnings code and description go in as parameters, while the
                    ' remaining columns are embedded through FormatSQLString.
                    SQL = "INSERT INTO tblLaborEmployees " & _
                                    " ( [Company Code],  [Last Name],  [First Name],  [Employee],  [Pay Date],  Department, " & _
                                    "[Earnings Code],  [Hours],  [Dollars],  [Importer],  [Description] ) " & _
                                    " VALUES (@CompanyCode,@LastName,@FirstName," & _
                                    FormatSQLString(row.Item("Employee")) & "," & _
                                    FormatSQLString(row.Item("Pay Date")) & "," & _
                                    FormatSQLString(row.Item("Department")) & ",@EarningsCode," & _
                                    FormatSQLString(row.Item("Hours")) & "," & _
                                    FormatSQLString(row.Item("Dollars")) & "," & _
                                    FormatSQLString(row.Item("Importer")) & ",@Description)"
                    cmd.CommandText = SQL
                    ' The same command is reused for every row, so parameters are cleared first;
                    ' otherwise the second AddWithValue for the same name would duplicate it.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@CompanyCode", row.Item("Company Code").ToString())
                    cmd.Parameters.AddWithValue("@LastName", row.Item("Last Name").ToString())
                    cmd.Parameters.AddWithValue("@FirstName", row.Item("First Name").ToString())
                    cmd.Parameters.AddWithValue("@EarningsCode", row.Item("Earnings Code").ToString())
                    cmd.Parameters.AddWithValue("@Description", row.Item("Description").ToString())
                    cmd.ExecuteNonQuery()
                Next
            End If


        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Sub
#End Region

#Region "Employee Data Migration"
    ''' <summary>
    ''' Collapses the employee rows of EMPLEADOBASICO to one row per person, company, site and job.
    ''' </summary>
    Public Function GetOriginalEmployess() As DataTable
        ' A null FechaRetiro is replaced by a far-future date before MAX, so if any grouped row
        ' has no retirement date the group reports that far-future value instead of an older
        ' retirement.
        Dim SQL As String = " Select  [CodigoNomina] ,[PrimerApellido], SegundoApellido, [PrimerNombre], [SegundoNombre] ,CONVERT(VARCHAR(20),[Identificacion]) AS Identificacion,[Genero],[FechaNacimiento], MAX( ISNULL(FechaRetiro, '3000-01-01') ) AS FechaRetiro, MAX(FechaIngreso) AS FechaIngreso ,[SiglaEmpresa],[Cargo],'' AS DescripcionCargo, [SiglaSede] FROM [EMPLEADOBASICO]  " & _
            " GROUP BY  [CodigoNomina],[PrimerApellido],[SegundoApellido], [PrimerNombre],[SegundoNombre],CONVERT(VARCHAR(20),[Identificacion]),[Genero],[FechaNacimiento],[SiglaEmpresa],[Cargo], [SiglaSede]"

        Return GetDataTable(SQL)
    End Function
#End Region

#Region "Employee Data TotalVision"
    ''' <summary>
    ''' Reads employees with their person, business unit and job title; names are cut to 20
    ''' characters each and null parts become empty strings. An empty companyCode returns every
    ''' business unit.
    ''' </summary>
    Public Function GetEmployeesFromTVToMeteoro(ByVal companyCode As String) As DataTable
        Dim SQL As String = "SELECT DISTINCT " & _
        " CONVERT(VARCHAR(20),Persons.DocumentId) DocumentId," & _
        "CONVERT(TINYINT  ,Employees.Active) Active ,CONVERT(VARCHAR(20),Employees.Code) Code," & _
        "CONVERT(DATE,Employees.EmploymentDate) EmploymentDate, " & _
        " CONVERT(DATE, Employees.TerminationDate) TerminationDate," & _
        " ISNULL(CONVERT(VARCHAR(20), Persons.FirstName),'') FirstName, " & _
        " ISNULL(CONVERT(VARCHAR(20), Persons.MiddleName),'') MiddleName, " & _
        " ISNULL(CONVERT(VARCHAR(20),Persons.LastName),'') LastName, " & _
        " ISNULL(CONVERT(VARCHAR(20),Persons.SecondLastName),'') SecondLastName," & _
        " CONVERT( TINYINT, Persons.Gender) as Sex," & _
        " CONVERT(date, case (Persons.BirthDate) when '01-01-1800' then GETDATE() ELSE Persons.BirthDate END) " & _
        " BirthDate, " & _
        " CONVERT(VARCHAR(2),BusinessUnits.Code) as BusinessCode, CONVERT(VARCHAR(5),JobTitles.Code) Job" & _
        " FROM [HumanResources].[Employees] AS Employees" & _
        " INNER JOIN  [BusinessCore].[Persons]  AS Persons ON Employees.PersonId = Persons.PersonId" & _
        " INNER JOIN  [BusinessCore]. [BusinessUnits]  AS BusinessUnits ON Employees.BusinessUnitId=BusinessUnits.BusinessUnitId" & _
        " INNER JOIN  [HumanResources].[JobTitles] AS JobTitles ON Employees.JobTitleId= JobTitles.JobTitleId"
        If companyCode.Length > 0 Then
            SQL &= " WHERE BusinessUnits.Code=" & FormatSQLString(companyCode)
        End If

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Like GetEmployeesFromTVToMeteoro but joins first and middle names, and last and second last
    ''' names, into two 50-character fields with a space, and omits the business unit and job codes.
    ''' </summary>
    Public Function GetEmployeesFromTVToWF(ByVal companyCode As String) As DataTable
        Dim SQL As String = "SELECT DISTINCT " & _
        " CONVERT(VARCHAR(20),Persons.DocumentId) DocumentId," & _
        "CONVERT(TINYINT  ,Employees.Active) Active ,CONVERT(VARCHAR(20),Employees.Code) Code," & _
        "CONVERT(DATE,Employees.EmploymentDate) EmploymentDate, " & _
        " CONVERT(DATE, Employees.TerminationDate) TerminationDate, " & _
        " CONVERT(VARCHAR(50), ISNULL(Persons.FirstName,'') +' ' +ISNULL(Persons.MiddleName,'')) as FirstName," & _
        " CONVERT(VARCHAR(50),ISNULL(Persons.LastName,'') + ' '+ ISNULL(Persons.SecondLastName,'')) as LastName," & _
        "CONVERT( TINYINT, Persons.Gender) as Sex," & _
        " CONVERT(date,  CASE " & _
        " WHEN (Persons.BirthDate)  = '01-01-1800' THEN GETDATE() " & _
        " WHEN (Persons.BirthDate)  <= '01-01-1900' THEN GETDATE() " & _
        " ELSE Persons.BirthDate END) " & _
        " BirthDate" & _
        " FROM [HumanResources].[Employees] As Employees" & _
        " INNER JOIN  [BusinessCore].[Persons]  As Persons On Employees.PersonId = Persons.PersonId" & _
        " INNER JOIN  [BusinessCore]. [BusinessUnits]  As BusinessUnits On Employees.BusinessUnitId=BusinessUnits.BusinessUnitId"
        If companyCode.Length > 0 Then
            SQL &= " WHERE BusinessUnits.Code=" & FormatSQLString(companyCode)
        End If

        Return GetDataTable(SQL)
    End Function
#End Region

#Region "AbsenceReporting"


    ''' <summary>
    ''' Returns the id of the absence report for an employee on a date. When no row matches,
    ''' ExecuteScalar returns Nothing and the nullable result has no value.
    ''' </summary>
    Public Function getEmployeeAbsenceReport(ByVal EmployeeId As Integer, ByVal AbsenceDate As DateTime) As Integer?
        Dim SQL As String = String.Empty
        Dim conn As New SqlConnection(mvConnectionString)
        Dim cmd As New SqlCommand

        Dim EmployeeAbsenceReporId As Integer?

        Try
            conn.Open()
            cmd.Connection = conn
            ''Agregando

            SQL = " Select EmployeeAbsenceReportId FROM TblEmployeeAbsenceReport "
            ' AbsenceDate is passed as a parameter so its DateTime value is compared directly
            ' rather than as formatted text.
            SQL += " WHERE employeeId = " & EmployeeId.ToString & " And AbsenceDate = @AbsenceDate"
            cmd.CommandText = SQL
            cmd.Parameters.AddWithValue("@AbsenceDate", AbsenceDate)
            EmployeeAbsenceReporId = cmd.ExecuteScalar

        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            cmd.Dispose()
        End Try

        Return EmployeeAbsenceReporId

    End Function
    ''' <summary>
    ''' Runs the SaveEmployeeAbsenceReport procedure with the new absence type; AbsenceTypeIdOld and
    ''' EmployeeReportId are used only for the history record.
    ''' </summary>
    Public Sub SaveEmployeeAbsenceReport(ByVal Type As Integer, ByVal EmployeeId As Integer, ByVal AbsenceDate As DateTime, ByVal AbsenceTypeIdNew As Integer, ByVal AbsenceTypeIdOld As Integer, ByVal EmployeeReportId As Integer?, ByVal CreationDate As DateTime, ByVal UserName As String)


        Dim conn As New SqlConnection(mvConnectionString)
        Dim cmd As New SqlCommand

        Try
            conn.Open()
            cmd.Connection = conn

            ' The procedure decides from @Type how to save; only Type 0 is treated specially here.
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "SaveEmployeeAbsenceReport"
            cmd.Parameters.Add("@Type", Type)
            cmd.Parameters.Add("@EmployeeId", EmployeeId)
            cmd.Parameters.Add("@AbsenceDate", AbsenceDate)
            cmd.Parameters.Add("@AbsenceTypeId", AbsenceTypeIdNew)
            cmd.Parameters.Add("@CreationDate", CreationDate)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            cmd.Dispose()
        End Try

        ' History is written after the save's connection is closed, on a new connection, so a
        ' history failure does not undo the saved report; the timestamp is UTC.
        If Type = 0 Then
            ' Create the history record
            SaveEmployeeAbsenceReportHistory(EmployeeReportId, AbsenceTypeIdOld, AbsenceTypeIdNew, UserName, DateTime.UtcNow)
        End If

    End Sub

    ''' <summary>
    ''' Records an absence type change from OldAbsence to NewAbsence by calling the history
    ''' procedure with the given user and time.
    ''' </summary>
    Public Sub SaveEmployeeAbsenceReportHistory(ByVal EmployeeAbsecenReportId As Integer, ByVal OldAbsence As Integer, ByVal NewAbsence As Integer, ByVal ChangeBy As String, ByVal DataModified As DateTime)


        Dim conn As New SqlConnection(mvConnectionString)
        Dim cmd As New SqlCommand

        Try
            conn.Open()
            cmd.Connection = conn

            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "SaveEmployeeAbsenceReportHistory"
            cmd.Parameters.Add("@EmployeeAbsenceReportId", EmployeeAbsecenReportId)
            cmd.Parameters.Add("@OldAbsenceTypeId", OldAbsence)
            cmd.Parameters.Add("@NewAbsenceTypeId", NewAbsence)
            cmd.Parameters.Add("@ChangeBy", ChangeBy)
            cmd.Parameters.Add("@DataModified", DataModified)
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            cmd.Dispose()
        End Try

    End Sub
#End Region
#Region "GetEmployeeToScan"
    ''' <summary>
    ''' Returns employees whose FullName appears as ScannedBy in tblFinalProductInventory; the match
    ''' is by name, and GROUP BY removes the repeats caused by many scanned items.
    ''' </summary>
    Public Function GetScanningEmployees(ByVal CompanyId As Integer) As DataTable
        Dim SQL As String = ""
        SQL += " SELECT Tv1.EmployeeId,Tv1.FullName "
        SQL += " FROM  tblEmployees Tv1"
        SQL += " INNER JOIN tblFinalProductInventory Tv2 ON Tv1.FullName=tv2.ScannedBy"
        SQL += " GROUP BY Tv1.EmployeeId ,Tv1.FullName"
        SQL += " ORDER BY FullName"

        Return GetDataTable(SQL)
    End Function

#End Region

#Region "Get Global Company"
    ''' <summary>
    ''' TOP 1 without ORDER BY returns whichever row the server reads first.
    ''' </summary>
    Public Function GetCompanyGlobalCompany() As DataTable
        Dim SQL As String


        SQL = "SELECT TOP 1 GlobalCompanyId FROM tblCompanies"
        Return GetDataTable(SQL)
    End Function
    ''' <summary>
    ''' Returns True only when the first GlobalCompanyId equals 2 and the general settings'
    ''' CompanyTypeId is not 4.
    ''' </summary>
    Public Function ValidateCompanyEmployee() As Boolean
        Dim dt As DataTable
        Dim res As Boolean = False
        Dim CompanyTypeId As Integer
        Dim DBSettings As New DBManagerSettings(mvConnectionString)
        Dim dr As DataRow = DBSettings.GetGeneralSettings()
        CompanyTypeId = Convert.ToInt32(dr("CompanyTypeId"))

        dt = GetCompanyGlobalCompany()
        ' Rows(0) expects tblCompanies to have at least one row. Equals(2) compares the boxed
        ' column value with an Integer, so it holds only when the column comes back as Int32 2.
        If dt.Rows(0).ItemArray(0).Equals(2) And CompanyTypeId <> 4 Then
            res = True
        End If
        dt.Dispose()
        Return res
    End Function
#End Region

#Region "Employees List"
    ''' <summary>
    ''' Filters qryEmployees by company and optionally by name, department, end date and employment
    ''' status, sorted through OrderByClause.
    ''' </summary>
    Public Function GetEmployees(ByVal CompanyId As Integer, ByVal DepartmentId As Integer, ByVal StatusId As EmployeeStatus, _
                                 ByVal SortBy As String, ByVal SortMode As String, ByVal EmployeeStatusid As Integer, ByVal Name As String) As DataTable
        Dim dt As DataTable
        Dim SQL As String = ""
        SQL += " Select qr.* FROM qryEmployees qr"
        SQL += " INNER JOIN tblemployees em On(em.EmployeeId = qr.employeeId)"
        SQL += " WHERE qr.CompanyId = " & CompanyId.ToString
        If Name <> "" Then SQL += "And em.FullName Like '%" & Name.Replace("'", "''") & "%'"
        ' DepartmentId -1 means all departments.
        If DepartmentId <> -1 Then SQL += " AND qr.DepartmentId = " & DepartmentId.ToString
        If StatusId = EmployeeStatus.Active Then
            SQL += " AND qr.WorkEndDate IS NULL "
        ElseIf StatusId = EmployeeStatus.Inactive Then
            SQL += " AND qr.WorkEndDate IS NOT NULL"
        End If

        ' EmployeeStatusid 1 keeps status 1; 0 keeps 0 and NULL together; any other value adds no
        ' status filter.
        If EmployeeStatusid = 1 Then
            SQL += " AND qr.EmploymentStatusId = 1"
        ElseIf EmployeeStatusid = 0 Then
            SQL += " AND (qr.EmploymentStatusId IS NULL"
            SQL += " OR qr.EmploymentStatusId = 0)"
        End If

        SQL += " ORDER BY " & OrderByClause(SortBy, SortMode)

        dt = GetDataTable(SQL)

        Return dt
    End Function

    ''' <summary>
    ''' Validates the sort before it is concatenated into SQL. SortBy must be one or more
    ''' comma-separated column references, each an identifier, bracketed name or number, optionally
    ''' dotted and followed by ASC or DESC; SortMode may only be blank, ASC or DESC.
    ''' </summary>
    Private Function OrderByClause(ByVal SortBy As String, ByVal SortMode As String) As String
        Dim name As String = "(?:\[[^\]]+\]|[A-Za-z_@#][\w@#$]*|\d+)"
        Dim column As String = name & "(?:\s*\.\s*" & name & ")*(?:\s+(?:ASC|DESC))?"
        Dim sortByPattern As String = "^\s*" & column & "(?:\s*,\s*" & column & ")*\s*$"
        ' A Nothing SortBy throws, while a Nothing SortMode passes and appends nothing after the
        ' space.
        If SortBy Is Nothing OrElse Not Regex.IsMatch(SortBy, sortByPattern, RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort expression.", "SortBy")
        End If
        If SortMode IsNot Nothing AndAlso Not Regex.IsMatch(SortMode, "^\s*(?:ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort direction.", "SortMode")
        End If
        ' For SortBy "FullName" and SortMode "DESC" the result is "FullName DESC".
        Return SortBy & " " & SortMode
    End Function

    ''' <summary>
    ''' Turns an employee back into an active temporary one: the code becomes T plus the id, so Id
    ''' 57 gives T57; the end date is cleared, EmploymentStatusId becomes 1 and the employment date
    ''' is set. Returns True on commit and False on any error, without rethrowing.
    ''' </summary>
    Public Function UpdateEmployeeToTemp(ByVal Id As Integer, ByVal Employmentdate As String)

        Dim SQL As String
        Dim conn As New SqlConnection(mvConnectionString)
        Dim cmd As New SqlCommand
        Dim tran As SqlTransaction

        Dim Resp As Boolean

        Try
            conn.Open()
            tran = conn.BeginTransaction
            cmd.Connection = conn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = tran

            SQL = " UPDATE tblemployees"
            SQL += " SET EmployeeCode = 'T" & Id.ToString & "',"
            SQL += " WorkEndDate = NULL,"
            SQL += " EmploymentStatusId = 1,"
            SQL += " EmploymentDate = @EmploymentDate"
            SQL += " FROM tblEmployees"
            SQL += " WHERE EmployeeId = " & Id.ToString

            cmd.CommandText = SQL
            ' A Nothing date string is sent as an empty string instead of a null parameter.
            cmd.Parameters.AddWithValue("@EmploymentDate", If(Employmentdate, String.Empty))
            cmd.ExecuteNonQuery()

            tran.Commit()
            Resp = True

        Catch ex As Exception
            ' tran stays Nothing if Open or BeginTransaction failed, so rollback and dispose are
            ' skipped in that case.
            If tran IsNot Nothing Then tran.Rollback()
            Resp = False
        Finally
            conn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cmd.Dispose()
            conn.Dispose()
        End Try
        Return Resp
    End Function

    ''' <summary>
    ''' Moves an employee to another department inside a transaction, returning False instead of
    ''' throwing when the update fails.
    ''' </summary>
    Public Function UpdateEmployeeDependence(ByVal Id As Integer, ByVal DepartmentId As Integer)
        Dim SQL As String
        Dim conn As New SqlConnection(mvConnectionString)
        Dim cmd As New SqlCommand
        Dim tran As SqlTransaction
        Dim Resp As Boolean

        Try
            conn.Open()
            tran = conn.BeginTransaction
            cmd.Connection = conn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = tran

            SQL = " UPDATE tblemployees"
            SQL += " SET DepartmentId = " & DepartmentId.ToString
            SQL += " FROM tblEmployees"
            SQL += " WHERE EmployeeId = " & Id.ToString

            cmd.CommandText = SQL
            cmd.ExecuteNonQuery()

            tran.Commit()
            Resp = True

        Catch ex As Exception
            If tran IsNot Nothing Then tran.Rollback()
            Resp = False
        Finally
            conn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cmd.Dispose()
            conn.Dispose()
        End Try
        Return Resp
    End Function
#End Region

End Class

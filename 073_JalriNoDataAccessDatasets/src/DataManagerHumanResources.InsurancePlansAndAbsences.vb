Imports JalriNo
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess.Datasets.DataManagerCommon
Imports JalriNo.Integration.Core
Imports System.Data.SqlClient
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports System.Text.RegularExpressions


Partial Public Class DataManagerHumanResources
    Inherits DataManagerCommon

    Public Function UpdateEmployee(ByVal EmployeeId As Integer, ByVal CompanyId As Integer, ByVal CreatedBy As String, ByVal Dependents() As Dependents, _
                                    ByVal Contacts As Contacts(), ByVal FirstName As String, ByVal LastName As String, ByVal Sex As Integer, _
                                    ByVal SocialSecurity As String, ByVal LicenseNumber As String, ByVal BirthDate As String, ByVal EmploymentDate As String, _
                                    ByVal WorkEndDate As String, ByVal DepartmentId As Integer, ByVal JobTitle As String, _
                                    ByVal EmploymentStatusId As Integer, ByVal SalaryTypeId As Integer, ByVal Salary As Single, ByVal CountryOfOrigin As String, _
                                    ByVal ImmigrationStatusId As Integer, ByVal VisaIssueDate As String, ByVal VisaExpirationDate As String, _
                                    ByVal Address As String, ByVal State As String, ByVal City As String, ByVal PhoneHome As String, ByVal ZipCode As String, _
                                    ByVal Email As String, ByVal MaritalStatus As String, ByVal FirstLanguage As String, _
                                    ByVal SecondLanguage As String, ByVal Race As String, ByVal Religion As String, ByVal Comments As String, _
                                    ByVal StudyLevelId As Integer, ByVal Major As String, ByVal Training As String, ByVal arrInsurances() As Integer, _
                                    ByVal arrRetirementId() As Integer, ByVal arrEmployeeCont() As Single, _
                                    ByVal arrEmployeeContType() As Integer, ByVal EmployeeCode As String, ByVal EmployeeKey As String) As Boolean
        ' Each method opens and disposes its own connection, so calls share nothing but ConnString
        ' and can be made in any order.
        Dim Conn As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim sSQL As String
        ' Each text argument goes through FormatToSQL before any SQL is built. Later lines append
        ' these values with no quotes of their own, so the statement relies on FormatToSQL having
        ' turned each variable into a complete SQL literal in place. Dates arrive as strings and
        ' take the same path.
        Call FormatToSQL(FirstName)
        Call FormatToSQL(LastName)
        Call FormatToSQL(SocialSecurity)
        Call FormatToSQL(LicenseNumber)
        Call FormatToSQL(JobTitle)
        Call FormatToSQL(Address)
        Call FormatToSQL(City)
        Call FormatToSQL(PhoneHome)
        Call FormatToSQL(ZipCode)
        Call FormatToSQL(Email)
        Call FormatToSQL(Comments)
        Call FormatToSQL(Major)
        Call FormatToSQL(Training)
        Call FormatToSQL(EmployeeCode)
        Call FormatToSQL(EmployeeKey)
        Call FormatToSQL(BirthDate)
        Call FormatToSQL(EmploymentDate)
        Call FormatToSQL(WorkEndDate)
        Call FormatToSQL(VisaIssueDate)
        Call FormatToSQL(VisaExpirationDate)
        ' ts stays Nothing if Open or BeginTransaction throws, which is why the Catch and Finally
        ' blocks test it before calling Rollback and Dispose.
        Dim ts As SqlTransaction
        Try
            Conn.Open()
            ts = Conn.BeginTransaction
            Cmd.Connection = Conn
            Cmd.CommandType = CommandType.Text
            ' Every statement below runs on this one command and transaction, so the employee
            ' update, the link deletes and the inserts commit or roll back together.
            Cmd.Transaction = ts
            'UPDATING EMPLOYEES    
            sSQL = "UPDATE tblEmployees SET "
            sSQL += "FirstName = " & FirstName
            sSQL += ", LastName = " & LastName
            sSQL += ", SocialSecurity = " & SocialSecurity
            sSQL += ", LicenseNumber = " & LicenseNumber
            ' A Sex of -1 is written as NULL instead of the number, and any other value goes in as
            ' its integer text. IIf evaluates both branches, but both here are plain strings.
            sSQL += ", Sex = " + IIf(Sex.ToString() = -1, "NULL", Sex.ToString())
            sSQL += ", BirthDate = " & BirthDate
            sSQL += ", EmploymentDate = " & EmploymentDate
            sSQL += ", WorkEndDate = " & WorkEndDate
            sSQL += ", DepartmentId = " & DepartmentId.ToString
            sSQL += ", JobTitle = " & JobTitle
            sSQL += ", EmploymentStatusId = " & EmploymentStatusId.ToString
            sSQL += ", SalaryTypeId = " & SalaryTypeId.ToString
            ' InvariantCulture fixes the decimal separator to a point. For example, 1234.5 becomes
            ' "1234.5" rather than "1234,5", which would not parse as one SQL number.
            sSQL += ", Salary = " & Salary.ToString(System.Globalization.CultureInfo.InvariantCulture)
            If ImmigrationStatusId.ToString() = "-1" Then 'Must set it to null, and not get the number
                sSQL += ", ImmigrationStatusId = NULL "
            Else
                sSQL += ", ImmigrationStatusId = " & ImmigrationStatusId.ToString
            End If
            ' CountryOfOrigin, State, MaritalStatus, both languages, Race and Religion share this
            ' pattern. The text "-1" becomes NULL, and only other values go through FormatToSQL,
            ' so the test always sees the raw argument.
            If CountryOfOrigin.ToString() = "-1" Then
                sSQL += ", CountryOfOrigin = " & "NULL"
            Else
                FormatToSQL(CountryOfOrigin)
                sSQL += ", CountryOfOrigin = " & CountryOfOrigin
            End If
            sSQL += ", VisaIssueDate = " & VisaIssueDate
            sSQL += ", VisaExpirationDate = " & VisaExpirationDate
            sSQL += ", Address = " & Address
            If State.ToString() = "-1" Then
                sSQL += ", State = " & "NULL"
            Else
                FormatToSQL(State)
                sSQL += ", State = " & State
            End If
            sSQL += ", City = " & City
            sSQL += ", PhoneHome = " & PhoneHome
            sSQL += ", ZipCode = " & ZipCode
            sSQL += ", Email = " & Email
            If MaritalStatus.ToString = "-1" Then
                sSQL += ", MaritalStatus = " & "NULL"
            Else
                FormatToSQL(MaritalStatus)
                sSQL += ", MaritalStatus = " & MaritalStatus
            End If
            If FirstLanguage.ToString() = "-1" Then
                sSQL += ", FirstLanguage = " & "NULL"
            Else
                FormatToSQL(FirstLanguage)
                sSQL += ", FirstLanguage = " & FirstLanguage
            End If
            If SecondLanguage.ToString() = "-1" Then
                sSQL += ", SecondLanguage = " & "NULL"
            Else
                FormatToSQL(SecondLanguage)
                sSQL += ", SecondLanguage = " & SecondLanguage
            End If
            If Race.ToString() = "-1" Then
                sSQL += ", Race = " & "NULL"
            Else
                FormatToSQL(Race)
                sSQL += ", Race = " & Race
            End If
            If Religion.ToString() = "-1" Then
                sSQL += ", Religion = " & "NULL"
            Else
                FormatToSQL(Religion)
                sSQL += ", Religion = " & Religion
            End If
            sSQL += ", Comments = " & Comments
            sSQL += ", Major = " & Major
            sSQL += ", Training = " & Training
            ' StudyLevelId uses 0, not -1, as its empty marker: 0 writes NULL, while 3 writes 3.
            If StudyLevelId.ToString() = "0" Then
                sSQL += ", StudyLevelId = " & "NULL"
            Else
                sSQL += ", StudyLevelId = " & StudyLevelId.ToString
            End If
            sSQL += ", EmployeeCode = " & EmployeeCode
            ' Unlike the marker tests above, this emptiness test sees EmployeeKey after
            ' FormatToSQL has already processed it at the top of the method.
            If EmployeeKey.ToString() <> "" Then
                sSQL += ", EmployeeKey = " & EmployeeKey
            Else
                sSQL += ", EmployeeKey = " & "NULL"
            End If
            ' All SET clauses target the row with this EmployeeId. If none matches,
            ' ExecuteNonQuery changes nothing and raises no error, and the method still goes on to
            ' rebuild the link rows.
            sSQL += " WHERE EmployeeId = " & EmployeeId.ToString
            Cmd.CommandText = sSQL
            ' Within the transaction, the relative order of the update and the deletes does not
            ' change the committed result. The deletes must come before the inserts, though, or
            ' the fresh rows would be removed.
            Cmd.ExecuteNonQuery()

            'DELETING CONTACTS, DEPENDENTS, INSURANCES AND RETIREMENTS
            sSQL = "DELETE FROM tblEmployeesAndContacts WHERE EmployeeId = " & EmployeeId.ToString
            ' These four deletes clear every existing link row for the employee. The arrays passed
            ' in therefore become the complete new set rather than additions, and a Nothing array
            ' leaves that table empty for the employee.
            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()
            sSQL = "DELETE FROM tblEmployeesAndDependents WHERE EmployeeId = " & EmployeeId.ToString
            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()
            sSQL = "DELETE FROM tblEmployeesAndInsurances WHERE EmployeeId = " & EmployeeId.ToString
            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()
            sSQL = "DELETE FROM tblEmployeesAndRetirements WHERE EmployeeId = " & EmployeeId.ToString
            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()

            'INSERTING DEPENDENTS
            Dim i As Integer
            ' Each dependent's text fields are formatted just before use, and its id is written
            ' exactly as supplied, so the caller decides the Id values of the rebuilt rows.
            If Dependents IsNot Nothing Then
                For i = 0 To Dependents.Length - 1
                    Call FormatToSQL(Dependents(i).Name)
                    Call FormatToSQL(Dependents(i).Relationship)
                    Call FormatToSQL(Dependents(i).BirthDate)
                    Call FormatToSQL(Dependents(i).SocialSecurity)
                    sSQL = "INSERT INTO tblEmployeesAndDependents (Id, EmployeeId, Name, Relationship, Sex, BirthDate, SocialSecurity) VALUES "
                    sSQL += "(" & Dependents(i).id.ToString & "," & EmployeeId.ToString & "," & Dependents(i).Name
                    sSQL += "," & Dependents(i).Relationship
                    ' Same -1 to NULL rule as the employee's own Sex column.
                    sSQL += "," & IIf(Dependents(i).Sex.ToString() = -1, "NULL", Dependents(i).Sex.ToString())
                    sSQL += "," & Dependents(i).BirthDate
                    sSQL += "," & Dependents(i).SocialSecurity & ")"
                    Cmd.CommandText = sSQL
                    Cmd.ExecuteNonQuery()
                Next
            End If

            ' Contacts are rebuilt like dependents, with caller-supplied ids and text fields run
            ' through FormatToSQL first.
            If Contacts IsNot Nothing Then
                For i = 0 To Contacts.Length - 1
                    Call FormatToSQL(Contacts(i).Name)
                    Call FormatToSQL(Contacts(i).Relationship)
                    Call FormatToSQL(Contacts(i).Phone)
                    Call FormatToSQL(Contacts(i).Address)

                    sSQL = "INSERT INTO tblEmployeesAndContacts (Id, EmployeeId, Name, Relationship, Phone, Address) VALUES "
                    sSQL += "(" & Contacts(i).id.ToString & "," & EmployeeId.ToString & "," & Contacts(i).Name
                    sSQL += "," & Contacts(i).Relationship
                    sSQL += "," & Contacts(i).Phone
                    sSQL += "," & Contacts(i).Address & ")"
                    Cmd.CommandText = sSQL
                    Cmd.ExecuteNonQuery()
                Next
            End If

            'INSERTING INSURANCES
            If arrInsurances IsNot Nothing Then
                For i = 0 To arrInsurances.Length - 1
                    sSQL = "INSERT INTO tblEmployeesAndInsurances (EmployeeId, InsuranceId) VALUES "
                    ' Insurance links hold only the two ids. A plan id listed twice in
                    ' arrInsurances produces two INSERT statements.
                    sSQL += "(" & EmployeeId.ToString & "," & arrInsurances(i).ToString & ")"
                    Cmd.CommandText = sSQL
                    Cmd.ExecuteNonQuery()
                Next
            End If

            'INSERTING RETIREMENTS
            If arrRetirementId IsNot Nothing Then
                ' arrEmployeeCont and arrEmployeeContType are read with the same index as
                ' arrRetirementId, so they are parallel arrays and must be at least as long. A
                ' shorter one throws IndexOutOfRangeException, which the Catch turns into a
                ' rollback and False.
                For i = 0 To arrRetirementId.Length - 1
                    sSQL = "INSERT INTO tblEmployeesAndRetirements (EmployeeId, RetirementId, EmployeeContribution, EmployeeContType) VALUES "
                    ' The contribution amount uses InvariantCulture for the same decimal-point
                    ' reason as Salary.
                    sSQL += "(" & EmployeeId.ToString & "," & arrRetirementId(i).ToString & "," & arrEmployeeCont(i).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & arrEmployeeContType(i).ToString & ")"
                    Cmd.CommandText = sSQL
                    Cmd.ExecuteNonQuery()
                Next
            End If
            ' Commit is reached only after every statement succeeded, and it is the only path that
            ' returns True.
            ts.Commit()
            UpdateEmployee = True
        Catch ex As Exception
            ' Rollback also undoes the update and the deletes, so a failed insert leaves the
            ' employee's previous data and link rows intact. The exception itself is discarded.
            If ts IsNot Nothing Then ts.Rollback()
            UpdateEmployee = False
        Finally
            ' Cleanup runs on both paths. The transaction is disposed before the command and
            ' connection it belongs to.
            Conn.Close()
            If ts IsNot Nothing Then ts.Dispose()
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes an employee and all four kinds of link rows in one transaction. Returns True on
    ''' commit and False after rolling back on any error.
    ''' </summary>
    Public Function DeleteEmployee(ByVal Id As Integer) As Boolean
        Dim Conn As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim sSQL As String
        Dim ts As SqlTransaction
        Try
            Conn.Open()
            ts = Conn.BeginTransaction
            Cmd.Connection = Conn
            Cmd.CommandType = CommandType.Text
            Cmd.Transaction = ts
            ' Link rows are deleted first and the tblEmployees row last. An Id with no rows
            ' deletes nothing, still commits and returns True.
            sSQL = "DELETE FROM tblEmployeesAndContacts WHERE EmployeeId = " & Id.ToString
            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()
            sSQL = "DELETE FROM tblEmployeesAndDependents WHERE EmployeeId = " & Id.ToString
            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()
            sSQL = "DELETE FROM tblEmployeesAndInsurances WHERE EmployeeId = " & Id.ToString
            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()
            sSQL = "DELETE FROM tblEmployeesAndRetirements WHERE EmployeeId = " & Id.ToString
            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()
            sSQL = "DELETE FROM tblEmployees WHERE EmployeeId = " & Id.ToString
            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()
            ts.Commit()
            DeleteEmployee = True
        Catch ex As Exception
            If ts IsNot Nothing Then ts.Rollback()
            DeleteEmployee = False
        Finally
            Conn.Close()
            If ts IsNot Nothing Then ts.Dispose()
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
#Region "Insurance plans"
    ''' <summary>
    ''' Returns the company's vendors whose VendorTypeId is 2, ordered by Name. The type value is
    ''' fixed here rather than passed in.
    ''' </summary>
    Public Function GetInsuranceCompanies(ByVal CompanyId As Integer) As DataTable
        Dim sSQL As String
        sSQL = "SELECT * FROM tblVendors WHERE CompanyId = " & CompanyId.ToString
        sSQL += " AND VendorTypeId = 2"
        sSQL += " ORDER BY Name"
        GetInsuranceCompanies = GetDataTable(sSQL)
    End Function

    ''' <summary>
    ''' Lists the company's plans from qryInsurances. SafeOrderBy adds an ORDER BY only when both
    ''' sort arguments pass its checks; otherwise rows come back in no guaranteed order.
    ''' </summary>
    Public Function GetInsurances(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sSQL As String
        sSQL = "SELECT * FROM qryInsurances WHERE CompanyId = " & CompanyId.ToString
        sSQL += SafeOrderBy(SortBy, SortMode)
        GetInsurances = GetDataTable(sSQL)
    End Function
    ''' <summary>
    ''' Uses the same qryInsurances source as the list, filtered to a single InsuranceId.
    ''' </summary>
    Public Function GetInsurance(ByVal Id As Integer) As DataTable
        Dim sSQL As String
        sSQL = "SELECT * FROM qryInsurances WHERE InsuranceId = " & Id.ToString
        GetInsurance = GetDataTable(sSQL)
    End Function
    ''' <summary>
    ''' Creates a plan and hands its new key back through the ByRef InsuranceId. No transaction is
    ''' used, and the id is assigned before the INSERT runs, so InsuranceId has already changed even
    ''' when the method returns False. Callers should check the result before using it.
    ''' </summary>
    Public Function InsertInsurance(ByVal CompanyId As Integer, ByRef InsuranceId As Integer, ByVal Name As String, ByVal VendorId As Integer, ByVal Premium As Single, _
                                    ByVal EmployerContribution As Single, ByVal PayType As Integer, ByVal DateEligible As Integer, ByVal Comments As String) As Boolean
        Dim Conn As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim sSQL As String
        Call FormatToSQL(Name)
        Call FormatToSQL(Comments)
        Try
            Conn.Open()
            Cmd.Connection = Conn
            Cmd.CommandType = CommandType.Text
            ' GetNextID is a method of this class and does not receive Conn, so looking up the key
            ' and inserting the row are separate steps.
            InsuranceId = Me.GetNextID("tblInsurances", "InsuranceId")
            sSQL = "INSERT INTO tblInsurances (InsuranceId, CompanyId, Name, VendorId, Premium, EmployerContribution"
            sSQL += ", EmployerContributionType, DateEligible, Comments ) VALUES "
            ' Premium and EmployerContribution are written with InvariantCulture so the separator
            ' is always a point. Name and Comments arrive already formatted by FormatToSQL.
            sSQL += "(" & InsuranceId.ToString & "," & CompanyId.ToString & "," & Name & "," & VendorId.ToString & "," & Premium.ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' PayType is stored in the EmployerContributionType column, and UpdateInsurance maps
            ' it the same way.
            sSQL += "," & EmployerContribution.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & PayType.ToString & "," & DateEligible.ToString & "," & Comments & ")"
            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every editable column of one plan in a single statement. With a nonexistent id no
    ''' row changes, and the method still returns True.
    ''' </summary>
    Public Function UpdateInsurance(ByVal CompanyId As Integer, ByVal InsuranceId As Integer, ByVal Name As String, ByVal VendorId As Integer, ByVal Premium As Single, _
                                    ByVal EmployerContribution As Single, ByVal PayType As Integer, ByVal DateEligible As Integer, ByVal Comments As String) As Boolean
        Dim Conn As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim sSQL As String

        Call FormatToSQL(Name)
        Call FormatToSQL(Comments)
        Try
            Conn.Open()
            Cmd.Connection = Conn
            Cmd.CommandType = CommandType.Text
            sSQL = "UPDATE tblInsurances SET "
            ' InsuranceId is set to its own value, so this method never changes a plan's key.
            sSQL += "InsuranceId = " & InsuranceId.ToString
            sSQL += ", Name = " & Name
            sSQL += ", VendorId = " & VendorId.ToString
            sSQL += ", Premium = " & Premium.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL += ", EmployerContribution = " & EmployerContribution.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL += ", EmployerContributionType = " & PayType.ToString
            sSQL += ", DateEligible = " & DateEligible.ToString
            sSQL += ", Comments = " & Comments
            sSQL += " WHERE InsuranceId = " & InsuranceId.ToString
            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Only tblInsurances is touched. True means the statement ran, not that a matching row
    ''' existed.
    ''' </summary>
    Public Function DeleteInsurance(ByVal Id As Integer) As Boolean
        Dim Conn As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim sSQL As String
        Try
            Conn.Open()
            Cmd.Connection = Conn
            Cmd.CommandType = CommandType.Text
            sSQL = "DELETE FROM tblInsurances WHERE InsuranceId = " & Id.ToString
            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()
            DeleteInsurance = True
        Catch ex As Exception
            DeleteInsurance = False
        Finally
            Conn.Close()
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same shape as GetInsurances, but reads tblRetirements directly instead of a query.
    ''' </summary>
    Public Function GetRetirementPlans(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sSQL As String
        sSQL = "SELECT * FROM tblRetirements WHERE CompanyId = " & CompanyId.ToString
        sSQL += SafeOrderBy(SortBy, SortMode)
        GetRetirementPlans = GetDataTable(sSQL)
    End Function
    Public Function GetRetirementPlan(ByVal Id As Integer) As DataTable
        Dim sSQL As String
        sSQL = "SELECT * FROM tblRetirements WHERE RetirementId = " & Id.ToString
        GetRetirementPlan = GetDataTable(sSQL)
    End Function
    ''' <summary>
    ''' Mirrors InsertInsurance: the id from GetNextID is returned through ByRef RetirementId before
    ''' the INSERT runs, so it is set even when the method returns False.
    ''' </summary>
    Public Function InsertRetirementPlan(ByVal CompanyId As Integer, ByRef RetirementId As Integer, ByVal Name As String, ByVal EmployeeContribution As Single, ByVal EmployerContribution As Single, _
                                    ByVal MaxEmployeeContribution As Single, ByVal MaxEmployerContribution As Single, ByVal DateEligible As Integer, ByVal Comments As String) As Boolean
        Dim Conn As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim sSQL As String
        Call FormatToSQL(Name)
        Call FormatToSQL(Comments)
        Try
            Conn.Open()
            Cmd.Connection = Conn
            Cmd.CommandType = CommandType.Text
            RetirementId = Me.GetNextID("tblRetirements", "RetirementId")
            sSQL = "INSERT INTO tblRetirements (RetirementId, CompanyId, Name, EmployeeContribution, EmployerContribution"
            sSQL += ", MaxEmployeeContribution, MaxEmployerContribution, DateEligible, Comments ) VALUES "
            ' All four amounts go through InvariantCulture. For example, a MaxEmployeeContribution
            ' of 2500.75 is written as 2500.75 whatever the thread culture.
            sSQL += "(" & RetirementId.ToString & "," & CompanyId.ToString & "," & Name & "," & EmployeeContribution.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL += "," & EmployerContribution.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & MaxEmployeeContribution.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL += "," & MaxEmployerContribution.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & DateEligible.ToString & "," & Comments & ")"
            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Key-preserving update like UpdateInsurance: RetirementId is assigned to itself and also
    ''' selects the row in the WHERE clause.
    ''' </summary>
    Public Function UpdateRetirementPlan(ByVal CompanyId As Integer, ByVal RetirementId As Integer, ByVal Name As String, ByVal EmployeeContribution As Single, ByVal EmployerContribution As Single, _
                                    ByVal MaxEmployeeContribution As Single, ByVal MaxEmployerContribution As Single, ByVal DateEligible As Integer, ByVal Comments As String) As Boolean
        Dim Conn As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim sSQL As String

        Call FormatToSQL(Name)
        Call FormatToSQL(Comments)
        Try
            Conn.Open()
            Cmd.Connection = Conn
            Cmd.CommandType = CommandType.Text
            sSQL = "UPDATE tblRetirements SET "
            sSQL += "RetirementId = " & RetirementId.ToString
            sSQL += ", Name = " & Name
            sSQL += ", EmployeeContribution = " & EmployeeContribution.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL += ", EmployerContribution = " & EmployerContribution.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL += ", MaxEmployeeContribution = " & MaxEmployeeContribution.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL += ", MaxEmployerContribution = " & MaxEmployerContribution.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL += ", DateEligible = " & DateEligible.ToString
            sSQL += ", Comments = " & Comments
            sSQL += " WHERE RetirementId = " & RetirementId.ToString
            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Removes the row from tblRetirements only. Returns True when the statement runs, even if no
    ''' row matched.
    ''' </summary>
    Public Function DeleteRetirementPlan(ByVal Id As Integer) As Boolean
        Dim Conn As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Cmd As SqlCommand = New SqlCommand
        Dim sSQL As String
        Try
            Conn.Open()
            Cmd.Connection = Conn
            Cmd.CommandType = CommandType.Text
            sSQL = "DELETE FROM tblRetirements WHERE RetirementId = " & Id.ToString
            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
#End Region
    'Absences              
    Public Function GetAbsences(ByVal CompanyId As Integer) As DataTable
        ' The OR returns the company's own absence types plus every row stored with CompanyId -1,
        ' so those rows appear for all companies. Results are ordered by AbsenceTypeId.
        Dim sSQL As String
        Dim dt As DataTable = New DataTable
        sSQL = "SELECT * FROM tblAbsenceTypes WHERE CompanyId = " & CompanyId.ToString
        sSQL += " OR CompanyId = -1"
        sSQL += " ORDER BY AbsenceTypeId"
        dt = GetDataTable(sSQL)
        Return dt
    End Function
    ''' <summary>
    ''' Creates an absence type and returns its id through ByRef Id. GetNextID runs before the Try,
    ''' so an exception there reaches the caller instead of producing False, and Id is already set
    ''' if the INSERT later fails.
    ''' </summary>
    Public Function InsertAbsence(ByRef Id As Integer, ByVal CompanyId As Integer, ByVal Name As String) As Boolean
        Dim sSQL As String
        Dim Conn As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Cmd As SqlCommand
        Id = Me.GetNextID("tblAbsenceTypes", "AbsenceTypeId")
        sSQL = "INSERT INTO tblAbsenceTypes (AbsenceTypeId, CompanyId, Name) VALUES "
        ' Name is quoted here by hand rather than by FormatToSQL: each apostrophe becomes a
        ' backtick. For example, Doctor's visit is stored as Doctor`s visit inside single quotes.
        sSQL += "(" & Id.ToString() & "," & CompanyId.ToString & ",'" & Name.Replace("'", "`") & "')"
        Try
            Conn.Open()
            ' Cmd is created only after Open succeeds, which is why Finally checks it for Nothing
            ' before disposing.
            Cmd = New SqlCommand(sSQL, Conn)
            Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            If Cmd IsNot Nothing Then Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Renames one absence type using the same apostrophe-to-backtick rule as InsertAbsence. An id
    ''' with no row still returns True.
    ''' </summary>
    Public Function UpdateAbsence(ByVal Id As Integer, ByVal Name As String) As Boolean
        Dim sSQL As String
        Dim Conn As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Cmd As SqlCommand

        sSQL = "UPDATE tblAbsenceTypes SET Name = '" & Name.Replace("'", "`") & "'"
        sSQL += " WHERE AbsenceTypeId = " & Id.ToString
        Try
            Conn.Open()
            Cmd = New SqlCommand(sSQL, Conn)
            Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            If Cmd IsNot Nothing Then Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Removes one absence type by id. Rows in tblAbsences that refer to it are not touched by this
    ''' statement.
    ''' </summary>
    Public Function DeleteAbsence(ByVal Id As Integer) As Boolean
        Dim sSQL As String
        Dim Conn As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Cmd As SqlCommand

        sSQL = "DELETE FROM tblAbsenceTypes WHERE AbsenceTypeId = " & Id.ToString
        Try
            Conn.Open()
            Cmd = New SqlCommand(sSQL, Conn)
            Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            If Cmd IsNot Nothing Then Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Combines the company and employee filters on qryAbsences, with optional sorting through
    ''' SafeOrderBy.
    ''' </summary>
    Public Function GetEmployeeAbsences(ByVal CompanyId As Integer, ByVal EmployeeId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sSQL As String
        Dim dt As DataTable = New DataTable
        sSQL = "SELECT * FROM qryAbsences WHERE CompanyId = " & CompanyId.ToString
        sSQL += " AND EmployeeId = " & EmployeeId.ToString
        sSQL += SafeOrderBy(SortBy, SortMode)
        dt = GetDataTable(sSQL)
        Return dt
    End Function

    ''' <summary>
    ''' Records one absence. The id comes from GetNextID with EmployeeId passed as an extra column
    ''' and value, and the row is later addressed by Id together with EmployeeId. As in
    ''' InsertAbsence, GetNextID runs outside the Try, and Id is set before the INSERT executes.
    ''' </summary>
    Public Function InsertEmployeeAbsence(ByRef Id As Integer, ByVal EmployeeId As Integer, ByVal AbsenceTypeId As Integer, ByVal StartDate As String, ByVal FinishDate As String, ByVal Comments As String, ByVal CreatedBy As String) As Boolean
        Dim sSQL As String
        Dim Conn As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Cmd As SqlCommand
        ' The creation stamp is the local clock as ISO-style text with a T between date and time.
        ' It is built with InvariantCulture so separators do not vary with the thread culture,
        ' then formatted like the other strings.
        Dim DateCreated As String = Date.Now.ToString("yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        Id = Me.GetNextID("tblAbsences", "Id", "EmployeeId", EmployeeId.ToString)
        Call FormatToSQL(StartDate)
        Call FormatToSQL(FinishDate)
        Call FormatToSQL(Comments)
        Call FormatToSQL(DateCreated)
        Call FormatToSQL(CreatedBy)
        sSQL = "INSERT INTO tblAbsences (Id, EmployeeId, AbsenceTypeId, StartDate, "
        sSQL += " FinishDate, Comments, CreatedBy, DateCreated) VALUES "
        sSQL += "(" & Id.ToString() & "," & EmployeeId.ToString & "," & AbsenceTypeId.ToString
        sSQL += "," & StartDate & "," & FinishDate & "," & Comments & "," & CreatedBy & "," & DateCreated & ")"
        Try
            Conn.Open()
            Cmd = New SqlCommand(sSQL, Conn)
            Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            If Cmd IsNot Nothing Then Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Changes only the type, dates and comments of one absence, so CreatedBy and DateCreated keep
    ''' the values written at insert time.
    ''' </summary>
    Public Function UpdateEmployeeAbsence(ByVal Id As Integer, ByVal EmployeeId As Integer, ByVal AbsenceTypeId As Integer, ByVal StartDate As String, ByVal FinishDate As String, ByVal Comments As String) As Boolean
        Dim sSQL As String
        Dim Conn As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Cmd As SqlCommand

        Call FormatToSQL(StartDate)
        Call FormatToSQL(FinishDate)
        Call FormatToSQL(Comments)

        sSQL = "UPDATE tblAbsences SET "
        sSQL += "AbsenceTypeId = " & AbsenceTypeId.ToString
        sSQL += ", StartDate = " & StartDate
        sSQL += ", FinishDate = " & FinishDate
        sSQL += ", Comments = " & Comments
        ' Both Id and EmployeeId must match, so an Id paired with another employee changes nothing
        ' and still returns True.
        sSQL += " WHERE (Id = " & Id.ToString & ")AND(EmployeeId = " & EmployeeId.ToString & ")"
        Try
            Conn.Open()
            Cmd = New SqlCommand(sSQL, Conn)
            Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            If Cmd IsNot Nothing Then Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' EmployeeId comes before Id here, the reverse of UpdateEmployeeAbsence. Both must match the
    ''' row for it to be deleted.
    ''' </summary>
    Public Function DeleteEmployeeAbsence(ByVal EmployeeId As Integer, ByVal Id As Integer) As Boolean
        Dim sSQL As String
        Dim Conn As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Cmd As SqlCommand

        sSQL = "DELETE FROM tblAbsences WHERE (Id = " & Id.ToString & ")AND(EmployeeId = " & EmployeeId.ToString & ")"
        Try
            Conn.Open()
            Cmd = New SqlCommand(sSQL, Conn)
            Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            Conn.Close()
            If Cmd IsNot Nothing Then Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    'Builds the ORDER BY clause only from column lists and sort directions
    Private Shared Function SafeOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String
        ' The character class admits letters, digits, underscore, square brackets, dots, commas
        ' and spaces, so "LastName, FirstName" passes while "Name;" fails. The + also rejects an
        ' empty string, which likewise yields no clause.
        If SortBy Is Nothing OrElse Not Regex.IsMatch(SortBy, "^[A-Za-z0-9_\[\]\., ]+$") Then
            Return ""
        End If
        ' SortMode may be blank, or ASC or DESC in any letter case with surrounding spaces. "desc"
        ' passes and is appended unchanged, while "DESC, Id" fails.
        If SortMode Is Nothing OrElse Not Regex.IsMatch(SortMode, "^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then
            Return ""
        End If
        ' If either check fails, the whole clause is dropped and the query runs unsorted rather
        ' than raising an error. For example, SortBy "Name" with SortMode "" yields " ORDER BY
        ' Name ", which sorts ascending by SQL default.
        Return " ORDER BY " & SortBy & " " & SortMode
    End Function
End Class

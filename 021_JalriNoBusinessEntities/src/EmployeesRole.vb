' Describes one role held by an employee, combining the employee's first and last names with the
' role type text, its id and code and an active flag. The DatabaseTable and DatabaseColumn
' attributes map the class and each property to storage, so a property can be renamed without
' touching storage as long as its ColumnName argument is kept.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports JalriNo.Common.BusinessEntities
Imports System.Web.Services
Imports System.Web.Script.Services

''' <summary>
''' Maps to table tblEmployeesRoles in schema dbo, keyed by the EmployeeRoleId column.
''' </summary>
<DatabaseTable(Schema:="dbo", Name:="tblEmployeesRoles", PrimaryKey:="EmployeeRoleId")>
<ScriptService> _
Public Class EmployeesRole
    Inherits BusinessEntity


#Region "Members"
    Protected _EmployeeName As String
    Protected _LastEmployeeName As String
    Protected _EmployeeId As Integer
    Protected _EmployeeRoleType As String
    ''' <summary>
    ''' EmployeeRoleType holds the type text and EmployeeRoleTypeId its numeric key; both are mapped
    ''' to separate columns and nothing here keeps them in step.
    ''' </summary>
    Protected _EmployeeRoleTypeId As Integer
    Protected _EmployeeRoleCode As String
    Protected _IsActive As Boolean

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' Property and column names differ here: EmployeeName reads FirstName and LastEmployeeName
    ''' reads LastName, so queries must use the column names.
    ''' </summary>
    <DatabaseColumn(ColumnName:="FirstName", AllowNullValue:=False)>
    Public Property EmployeeName() As String
        Get
            Return _EmployeeName
        End Get
        Set(ByVal Value As String)
            _EmployeeName = Value
        End Set
    End Property
    <DatabaseColumn(ColumnName:="LastName", AllowNullValue:=False)>
    Public Property LastEmployeeName() As String
        Get
            Return _LastEmployeeName
        End Get
        Set(ByVal Value As String)
            _LastEmployeeName = Value
        End Set
    End Property
    <DatabaseColumn(ColumnName:="EmployeeId", AllowNullValue:=False)>
    Public Property EmployeeId() As Integer
        Get
            Return _EmployeeId
        End Get
        Set(ByVal Value As Integer)
            _EmployeeId = Value
        End Set
    End Property
    <DatabaseColumn(ColumnName:="EmployeeRoleType", AllowNullValue:=False)>
    Public Property EmployeeRoleType() As String
        Get
            Return _EmployeeRoleType
        End Get
        Set(ByVal Value As String)
            _EmployeeRoleType = Value
        End Set
    End Property
    <DatabaseColumn(ColumnName:="EmployeeRoleTypeId", AllowNullValue:=False)>
    Public Property EmployeeRoleTypeId() As Integer
        Get
            Return _EmployeeRoleTypeId
        End Get
        Set(ByVal Value As Integer)
            _EmployeeRoleTypeId = Value
        End Set
    End Property
    ''' <summary>
    ''' The only mapping with AllowNullValue True, so EmployeeRoleCode may come back as Nothing
    ''' while every other column here is declared non-null.
    ''' </summary>
    <DatabaseColumn(ColumnName:="Code", AllowNullValue:=True)>
    Public Property EmployeeRoleCode() As String
        Get
            Return _EmployeeRoleCode
        End Get
        Set(ByVal Value As String)
            _EmployeeRoleCode = Value
        End Set
    End Property
    <DatabaseColumn(ColumnName:="IsActive", AllowNullValue:=False)>
    Public Property IsActive() As Boolean
        Get
            Return _IsActive
        End Get
        Set(ByVal Value As Boolean)
            _IsActive = Value
        End Set
    End Property


#End Region

End Class

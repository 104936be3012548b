' Represents a user account row mapped to the Users table in the System schema, keyed by the
' string UserId. Most properties carry DatabaseColumn. SystemClient has none and starts as
' Nothing, unlike in SystemClientUsers, where the instance is created up front. Setters use the
' implicit Value parameter and store whatever they receive without checks.
imports GalviNor.Core.Data
<Serializable()>
<ScriptService()>
<DatabaseTable("Users","System","UserId")>
Public Class SystemUsers

    Protected _UserId As String
    <DatabaseColumn("UserId ",False)>
    Public Property UserId As String
        Get
            Return _UserId
        End Get
        Set
            _UserId=value
        End Set
    End Property

    Protected _SystemClient As SystemClient
    Public Property SystemClient As SystemClient
        Get
            Return _SystemClient
        End Get
        Set
            _SystemClient=value
        End Set
    End Property

    Protected _UserName As String
    <DatabaseColumn("UserName",False)>
    Public Property UserName As String
        Get
            Return _UserName
        End Get
        Set
            _UserName=value
        End Set
    End Property

    Protected _Password As String
    <DatabaseColumn("Password",False)>
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set
            _Password=value
        End Set
    End Property

    ''' <summary>
    ''' The columns flagged True here (DisplayName, PersonId, CreationDate and DateTimeZone) are the
    ''' ones that can hold Nothing. The False ones are either non-nullable value types or the
    ''' strings UserId, UserName and Password.
    ''' </summary>
    Protected _DisplayName As String
    <DatabaseColumn("DisplayName",true)>
    Public Property DisplayName As String
        Get
            Return _DisplayName
        End Get
        Set
            _DisplayName=value
        End Set
    End Property

    Protected _PersonId As Integer?
    <DatabaseColumn("PersonId",True)>
    Public Property PersonId As Integer?
        Get
            Return _PersonId
        End Get
        Set
            _PersonId=value
        End Set
    End Property

    ''' <summary>
    ''' IsActive defaults to False for a new instance.
    ''' </summary>
    Protected _IsActive As Boolean
    <DatabaseColumn("IsActive",false)>
    Public Property IsActive As Boolean
        Get
            Return _IsActive
        End Get
        Set
            _IsActive=value
        End Set
    End Property

    ''' <summary>
    ''' CreationUtcDate is a non-nullable Date, so an unset value reads as Date.MinValue.
    ''' CreationDate, by contrast, is nullable and stays Nothing.
    ''' </summary>
    Protected _CreationUtcDate As Date
    <DatabaseColumn("CreationUtcDate",false)>
    Public Property CreationUtcDate As Date
        Get
            Return _CreationUtcDate
        End Get
        Set
            _CreationUtcDate=value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a Long with no conversion. Nothing in this class combines it with either creation
    ''' date or with DateTimeZone.
    ''' </summary>
    Protected _DateOffSet As Long
    <DatabaseColumn("DateOffSet",false)>
    Public Property DateOffSet As Long
        Get
            Return _DateOffSet
        End Get
        Set
            _DateOffSet=value
        End Set
    End Property

    Protected _CreationDate As Date?
    <DatabaseColumn("CreationDate",True)>
    Public Property CreationDate As Date?
        Get
            Return _CreationDate
        End Get
        Set
            _CreationDate=value
        End Set
    End Property

    Protected _DateTimeZone As String
    <DatabaseColumn("DateTimeZone",True)>
    Public Property DateTimeZone As String
        Get
            Return _DateTimeZone
        End Get
        Set
            _DateTimeZone=value
        End Set
    End Property

End Class

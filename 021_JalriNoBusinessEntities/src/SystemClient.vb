' Describes a system client record whose five public properties are tied to table columns through
' DatabaseColumn attributes from GalviNor.Core.Data, while five more protected fields have no
' property. There is no logic; values pass through the properties unchanged.
Imports GalviNor.Core.Data

''' <summary>
''' Mapped to the System.SystemClients table, keyed on SystemClientId. Key, Name, Code and
''' IsActive are declared non-nullable.
''' </summary>
<Serializable()>
<System.Web.Script.Services.ScriptService()>
<DatabaseTable(Schema := "System", Name := "SystemClients", PrimaryKey := "SystemClientId")>
Public Class SystemClient
    Protected _SystemClientId As String
    Protected _Name As String
    Protected _Code As String
    Protected _IsActive As Boolean
    Protected _BusinessUnitId As String
    ''' <summary>
    ''' StandardId, LicenseKey, LicenseExpirationDate, SystemMenuId and TimeZoneId carry no property
    ''' or column attribute, so only this class and its subclasses can read or set them;
    ''' LicenseExpirationDate is non-nullable and starts at DateTime.MinValue.
    ''' </summary>
    Protected _StandardId As String
    Protected _LicenseKey As String
    Protected _LicenseExpirationDate As DateTime
    Protected _SystemMenuId As String
    Protected _TimeZoneId As String
    Public Sub New()

    End Sub
    ' =========================================================================
    ' Properties
    ' =========================================================================

    <DatabaseColumn(ColumnName:="SystemClientId", AllowNullValue:=False)>
    Public Property SystemClientId() As String
        Get
            Return Me._SystemClientId
        End Get
        Set(ByVal value As String)
            Me._SystemClientId = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="Name", AllowNullValue:=False)>
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            Me._Name = value
        End Set
    End Property

    <DatabaseColumn(ColumnName:="Code", AllowNullValue:=False)>
    Public Property Code() As String
        Get
            Return Me._Code
        End Get
        Set(ByVal value As String)
            Me._Code = value
        End Set
    End Property

    ''' <summary>
    ''' IsActive is a Boolean, so it can never hold Nothing and starts False on a new instance.
    ''' </summary>
    <DatabaseColumn(ColumnName:="IsActive", AllowNullValue:=False)>
    Public Property IsActive() As Boolean
        Get
            Return Me._IsActive
        End Get
        Set(ByVal value As Boolean)
            Me._IsActive = value
        End Set
    End Property
    ''' <summary>
    ''' BusinessUnitId is the one mapped property declared to allow nulls, so leaving it Nothing
    ''' matches its column attribute.
    ''' </summary>
    <DatabaseColumn(ColumnName:="BusinessUnitId", AllowNullValue:=True)>
    Public Property BusinessUnitId() As String
        Get
            Return Me._BusinessUnitId
        End Get
        Set(ByVal value As String)
            Me._BusinessUnitId = value
        End Set
    End Property

End Class

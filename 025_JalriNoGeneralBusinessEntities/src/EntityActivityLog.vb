' Records one change to one field of one database row: the table, the row key, the kind of action,
' the field name, its value before and after, who made the change and when. Old and new values are
' kept as strings, so callers must convert values of other types to text before storing them and
' parse them back when reading. No member validates or derives any field.
Imports System

Imports JalriNo.Enums
Imports JalriNo.Common.BusinessEntities
Imports System.Web.Script.Services

<Serializable()> _
<ScriptService()> _
Public Class EntityActivityLog
    Inherits BusinessEntity

#Region "Private Members"

    ''' <summary>
    ''' The row key is an Int32, so only rows identified by a 32-bit integer fit this record.
    ''' </summary>
    Protected _UniqueID As Int32
    Protected _TableName As String
    ''' <summary>
    ''' Uses DatabaseAction from the common entities namespace, not a type from
    ''' JalriNo.Enums, even though that namespace is imported.
    ''' </summary>
    Protected _Action As JalriNo.Common.BusinessEntities.DatabaseAction
    Protected _FieldName As String
    ''' <summary>
    ''' Either value may be left Nothing; nothing here requires both to be set or to differ.
    ''' </summary>
    Protected _OldValue As String
    Protected _NewValue As String

    Protected _User As String
    ''' <summary>
    ''' Defaults to Date.MinValue until assigned, because the class does not stamp the time itself.
    ''' </summary>
    Protected _LogDate As Date

#End Region   ' #Region "Private Members"
#Region "Properties"

    Public Property UniqueID() As Int32
        Get
            Return Me._UniqueID
        End Get
        Set(ByVal Value As Int32)
            Me._UniqueID = Value
        End Set
    End Property

    Public Property TableName() As String
        Get
            Return Me._TableName
        End Get
        Set(ByVal Value As String)
            Me._TableName = Value
        End Set
    End Property

    Public Property Action() As JalriNo.Common.BusinessEntities.DatabaseAction
        Get
            Return Me._Action
        End Get
        Set(ByVal Value As JalriNo.Common.BusinessEntities.DatabaseAction)
            Me._Action = Value
        End Set
    End Property

    Public Property FieldName() As String
        Get
            Return Me._FieldName
        End Get
        Set(ByVal Value As String)
            Me._FieldName = Value
        End Set
    End Property

    Public Property OldValue() As String
        Get
            Return Me._OldValue
        End Get
        Set(ByVal Value As String)
            Me._OldValue = Value
        End Set
    End Property

    Public Property NewValue() As String
        Get
            Return Me._NewValue
        End Get
        Set(ByVal Value As String)
            Me._NewValue = Value
        End Set
    End Property

    Public Property User() As String
        Get
            Return Me._User
        End Get
        Set(ByVal Value As String)
            Me._User = Value
        End Set
    End Property

    Public Property LogDate() As Date
        Get
            Return Me._LogDate
        End Get
        Set(ByVal Value As Date)
            Me._LogDate = Value
        End Set
    End Property

#End Region   ' #Region "Properties"
End Class

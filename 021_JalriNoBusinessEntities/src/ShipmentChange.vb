' Describes one requested change to a shipment: a Guid Id, text for the action, group, origin,
' user, comments and the AWB and HAWB numbers, an optional date, and two child lists of
' ShipmentChangeDetail and OrderLineShipmentStatusCauses entries. There is no constructor; the two
' lists are created by field initializers, and every other field keeps its type default until set.
Imports System
Imports System.Collections.Generic
Imports JalriNo.Common.BusinessEntities

<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class ShipmentChange
    ''' <summary>
    ''' With no constructor, Id starts as Guid.Empty; a caller that needs a distinct id has to
    ''' assign one.
    ''' </summary>
    Protected _Id As Guid
    Protected _Action As String
    Protected _UP As String
    ''' <summary>
    ''' DateOption is the only date and is nullable, so it can stay unset instead of carrying
    ''' Date.MinValue.
    ''' </summary>
    Protected _DateOption As Nullable(Of Date)
    Protected _ShipmentGroup As String
    Protected _Origin As String
    Protected _CreationUser As String
    Protected _Comments As String
    Protected _AWB As String
    Protected _HAWB As String
    ''' <summary>
    ''' Both lists are created as each instance is built, so details and causes can be added to a
    ''' new ShipmentChange straight away; the property setters can still replace either list or set
    ''' it to Nothing.
    ''' </summary>
    Protected _ShipmentDetailList As List(Of ShipmentChangeDetail) = New List(Of ShipmentChangeDetail)
    Protected _OrderLineShipmentStatusCauses As List(Of OrderLineShipmentStatusCauses) = New List(Of OrderLineShipmentStatusCauses)

    Public Property Id() As Guid
        Get
            Return Me._Id
        End Get
        Set(ByVal value As Guid)
            Me._Id = value
        End Set
    End Property

    ''' <summary>
    ''' The brackets only escape the name in the declaration; callers still use it as Action.
    ''' </summary>
    Public Property [Action]() As String
        Get
            Return Me._Action
        End Get
        Set(ByVal value As String)
            Me._Action = value
        End Set
    End Property

    Public Property UP() As String
        Get
            Return Me._UP
        End Get
        Set(ByVal value As String)
            Me._UP = value
        End Set
    End Property

    Public Property ShipmentGroup() As String
        Get
            Return Me._ShipmentGroup
        End Get
        Set(ByVal value As String)
            Me._ShipmentGroup = value
        End Set
    End Property

    Public Property DateOption() As Nullable(Of Date)
        Get
            Return Me._DateOption
        End Get
        Set(ByVal value As Nullable(Of Date))
            Me._DateOption = value
        End Set
    End Property

    Public Property ShipmentDetailList() As List(Of ShipmentChangeDetail)
        Get
            Return Me._ShipmentDetailList
        End Get
        Set(ByVal value As List(Of ShipmentChangeDetail))
            Me._ShipmentDetailList = value
        End Set
    End Property

    Public Property OrderLineShipmentStatusCauses() As List(Of OrderLineShipmentStatusCauses)
        Get
            Return Me._OrderLineShipmentStatusCauses
        End Get
        Set(ByVal value As List(Of OrderLineShipmentStatusCauses))
            Me._OrderLineShipmentStatusCauses = value
        End Set
    End Property

    Public Property Origin() As String
        Get
            Return Me._Origin
        End Get
        Set(ByVal value As String)
            Me._Origin = value
        End Set
    End Property

    Public Property CreationUser() As String
        Get
            Return Me._CreationUser
        End Get
        Set(ByVal value As String)
            Me._CreationUser = value
        End Set
    End Property

    Public Property Comments() As String
        Get
            Return Me._Comments
        End Get
        Set(ByVal value As String)
            Me._Comments = value
        End Set
    End Property

    Public Property AWB() As String
        Get
            Return Me._AWB
        End Get
        Set(ByVal value As String)
            Me._AWB = value
        End Set
    End Property

    Public Property HAWB() As String
        Get
            Return Me._HAWB
        End Get
        Set(ByVal value As String)
            Me._HAWB = value
        End Set
    End Property
End Class

' Holds one line of a shipment change: a Guid Id, order type and number, an item number, a box
' count, an optional due date, optional parent and global Guid links, and free text in UC and
' InfoLog. It has no constructor and no logic; ShipmentChange collects these in its
' ShipmentDetailList.
Imports System
Imports JalriNo.Products.BusinessEntities

<Serializable()>
<System.Web.Script.Services.ScriptService()>
Public Class ShipmentChangeDetail
    ''' <summary>
    ''' Id is a non-nullable Guid and starts as Guid.Empty, while ParentId and GlobalId are
    ''' nullable, so a detail without those links holds Nothing rather than Guid.Empty.
    ''' </summary>
    Protected _Id As Guid
    Protected _UC As String
    Protected _OrderType As String
    Protected _OrderNumber As String
    ''' <summary>
    ''' Item and Boxes are plain integers defaulting to 0; nothing here checks that Boxes is
    ''' positive.
    ''' </summary>
    Protected _Item As Integer
    ''' <summary>
    ''' DueUC is nullable, so a detail can carry no due date at all.
    ''' </summary>
    Protected _DueUC As Nullable(Of Date)
    Protected _Boxes As Integer
    Protected _ParentId As Nullable(Of Guid)
    Protected _GlobalId As Nullable(Of Guid)
    Protected _InfoLog As String

    Public Property Id() As Guid
        Get
            Return Me._Id
        End Get
        Set(ByVal value As Guid)
            Me._Id = value
        End Set
    End Property

    Public Property UC() As String
        Get
            Return Me._UC
        End Get
        Set(ByVal value As String)
            Me._UC = value
        End Set
    End Property

    ''' <summary>
    ''' InfoLog is free text with no length or format rule here.
    ''' </summary>
    Public Property InfoLog() As String
        Get
            Return Me._InfoLog
        End Get
        Set(ByVal value As String)
            Me._InfoLog = value
        End Set
    End Property

    Public Property OrderType() As String
        Get
            Return Me._OrderType
        End Get
        Set(ByVal value As String)
            Me._OrderType = value
        End Set
    End Property

    Public Property OrderNumber() As String
        Get
            Return Me._OrderNumber
        End Get
        Set(ByVal value As String)
            Me._OrderNumber = value
        End Set
    End Property

    Public Property Item() As Integer
        Get
            Return Me._Item
        End Get
        Set(ByVal value As Integer)
            Me._Item = value
        End Set
    End Property

    Public Property DueUC() As Nullable(Of Date)
        Get
            Return Me._DueUC
        End Get
        Set(ByVal value As Nullable(Of Date))
            Me._DueUC = value
        End Set
    End Property

    Public Property Boxes() As Integer
        Get
            Return Me._Boxes
        End Get
        Set(ByVal value As Integer)
            Me._Boxes = value
        End Set
    End Property

    Public Property ParentId() As Nullable(Of Guid)
        Get
            Return Me._ParentId
        End Get
        Set(ByVal value As Nullable(Of Guid))
            Me._ParentId = value
        End Set
    End Property

    Public Property GlobalId() As Nullable(Of Guid)
        Get
            Return Me._GlobalId
        End Get
        Set(ByVal value As Nullable(Of Guid))
            Me._GlobalId = value
        End Set
    End Property
End Class

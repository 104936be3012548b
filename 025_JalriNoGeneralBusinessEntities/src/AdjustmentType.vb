' Describes one kind of adjustment: its name, code, mode, value, running total, category and
' position in a sequence. ApplicationModeName, Value and TotalAmount also implement
' IOrderLineAdjustmentType, so code that holds only that interface reads and writes these same
' fields. No member computes anything, and every value is set by the caller.
Imports System

Imports JalriNo.Enums
Imports JalriNo.Common.BusinessEntities
Imports System.Web.Script.Services

<Serializable()> _
<ScriptService()> _
Public Class AdjustmentType
    Inherits JalriNo.Common.BusinessEntities.BusinessEntity
    Implements JalriNo.Common.BusinessEntities.IOrderLineAdjustmentType

#Region "Private Members"

    Protected _Name As String
    ''' <summary>
    ''' The enum value and _ApplicationModeName are stored separately and never synced here, so
    ''' setting one leaves the other unchanged, and the interface sees only the name.
    ''' </summary>
    Protected _ApplicationMode As ApplicationMode
    Protected _ApplicationModeName As String
    ''' <summary>
    ''' Setting Value does not touch _TotalAmount; if a total depends on Value, the caller must
    ''' recompute it and assign it.
    ''' </summary>
    Protected _Value As Decimal

    Protected _Comments As String
    Protected _Code As String

    Protected _TotalAmount As Decimal
    ''' <summary>
    ''' Starts as Nothing, so callers must check it before reading its Name or DateCreated.
    ''' </summary>
    Protected _MonetaryAdjustmentCategory As AdjustmentCategory
    ''' <summary>
    ''' Defaults to 0; nothing here checks that sequence numbers are distinct across adjustment
    ''' types.
    ''' </summary>
    Protected _SequenceNumber As Int32

#End Region   ' #Region "Private Members"

#Region "Properties"

    ' Made protected _Name into public
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal Value As String)
            Me._Name = Value
        End Set
    End Property

    Public Property ApplicationMode() As ApplicationMode
        Get
            Return Me._ApplicationMode
        End Get
        Set(ByVal Value As ApplicationMode)
            Me._ApplicationMode = Value
        End Set
    End Property
    ''' <summary>
    ''' The Implements clause binds this property to the interface member, so changing its type or
    ''' removing the clause breaks IOrderLineAdjustmentType callers.
    ''' </summary>
    Public Property ApplicationModeName() As String Implements Common.BusinessEntities.IOrderLineAdjustmentType.ApplicationModeName
        Get
            Return Me._ApplicationModeName
        End Get
        Set(ByVal Value As String)
            Me._ApplicationModeName = Value
        End Set
    End Property

    Public Property Value() As Decimal Implements Common.BusinessEntities.IOrderLineAdjustmentType.Value
        Get
            Return Me._Value
        End Get
        Set(ByVal Value As Decimal)
            Me._Value = Value
        End Set
    End Property

    Public Property Comments() As String
        Get
            Return Me._Comments
        End Get
        Set(ByVal Value As String)
            Me._Comments = Value
        End Set
    End Property

    Public Property Code() As String
        Get
            Return Me._Code
        End Get
        Set(ByVal Value As String)
            Me._Code = Value
        End Set
    End Property

    Public Property TotalAmount() As Decimal Implements Common.BusinessEntities.IOrderLineAdjustmentType.TotalAmount
        Get
            Return Me._TotalAmount
        End Get
        Set(ByVal Value As Decimal)
            Me._TotalAmount = Value
        End Set
    End Property

    Public Property MonetaryAdjustmentCategory() As AdjustmentCategory
        Get
            Return Me._MonetaryAdjustmentCategory
        End Get
        Set(ByVal Value As AdjustmentCategory)
            Me._MonetaryAdjustmentCategory = Value
        End Set
    End Property
    Public Property SequenceNumber() As Int32
        Get
            Return Me._SequenceNumber
        End Get
        Set(ByVal Value As Int32)
            Me._SequenceNumber = Value
        End Set
    End Property

#End Region   ' #Region "Properties"

End Class

Imports System.ComponentModel.DataAnnotations
Imports System.Web.Script.Services
Imports GalviNor.Core.Win.Data
Imports JalriNo.Enums
Imports JalriNo.Common.BusinessEntities

#Region "Base entities"

''' <summary>
''' Stores a work order number with a pick order id and a boxes-picked id, plus a whole box count
''' and a fractional full-box count that FullEqBox combines.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class ThinCoolerWorkOrderLine
    Inherits BusinessEntity

    Protected _WorkOrderNumber As Integer
    Protected _ShippingPickOrderId As Integer
    Protected _ShippingPickOrderLineBoxesPickedId As Integer
    ''' <summary>
    ''' Boxes and FullBoxes are set independently; nothing keeps FullBoxes within Boxes or keeps
    ''' either one non-negative.
    ''' </summary>
    Protected _Boxes As Integer
    Protected _FullBoxes As Double
    ''' <summary>
    ''' Nullable. Nothing means no mode was set, which is a different value from
    ''' ShippingProductGroupingMode.None.
    ''' </summary>
    Protected _GroupingProductMode As ShippingProductGroupingMode?

    Public Property WorkOrderNumber As Integer
        Get
            Return _WorkOrderNumber
        End Get
        Set(value As Integer)
            _WorkOrderNumber = value
        End Set
    End Property

    Public Property ShippingPickOrderId As Integer
        Get
            Return _ShippingPickOrderId
        End Get
        Set(value As Integer)
            _ShippingPickOrderId = value
        End Set
    End Property

    Public Property ShippingPickOrderLineBoxesPickedId As Integer
        Get
            Return _ShippingPickOrderLineBoxesPickedId
        End Get
        Set(value As Integer)
            _ShippingPickOrderLineBoxesPickedId = value
        End Set
    End Property

    Public Property Boxes As Integer
        Get
            Return _Boxes
        End Get
        Set(value As Integer)
            _Boxes = value
        End Set
    End Property

    Public Property FullBoxes As Double
        Get
            Return _FullBoxes
        End Get
        Set(value As Double)
            _FullBoxes = value
        End Set
    End Property

    ''' <summary>
    ''' Test HasValue before reading Value, since reading Value on Nothing throws
    ''' InvalidOperationException.
    ''' </summary>
    Public Property GroupingProductMode As ShippingProductGroupingMode?
        Get
            Return _GroupingProductMode
        End Get
        Set(value As ShippingProductGroupingMode?)
            _GroupingProductMode = value
        End Set
    End Property

    ''' <summary>
    ''' Full-box equivalent per physical box. For example, FullBoxes 3.0 over Boxes 6 gives 0.5.
    ''' When Boxes is 0, the Double division returns NaN or Infinity instead of throwing.
    ''' </summary>
    Public ReadOnly Property FullEqBox As Double
        Get
            ' VB's / operator always does floating-point division, so the Integer Boxes widens to
            ' Double. FullBoxes 2.0 over Boxes 4 gives 0.5 rather than 0, 0 over 0 gives NaN, and
            ' 3.0 over 0 gives positive Infinity. The value is worked out on each read, so it
            ' follows later changes to either field.
            Return _FullBoxes / _Boxes
        End Get
    End Property
End Class

#End Region

#Region "Complex Entities"
#End Region

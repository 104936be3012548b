' Pairs an order line id with a price level id as a plain serializable record whose properties
' store values unchanged.
Imports JalriNo.Common.BusinessEntities

''' <summary>
''' Serializable lets the runtime serializer copy both protected fields. The other classes in this
''' set do not carry this attribute.
''' </summary>
<Serializable()>
<Global.System.Web.Script.Services.ScriptService()>
Public Class OrderLinePriceLevel
    Inherits BusinessEntity

#Region "Constructors"

    Sub New()

    End Sub

#End Region

#Region "Fields"

    Protected _LineId As Integer
    Protected _PriceLevelId As Integer

#End Region

#Region "Properties"

    Public Property LineId As Integer
        Get
            Return _LineId
        End Get
        Set(ByVal value As Integer)
            _LineId = value
        End Set
    End Property

    Public Property PriceLevelId As Integer
        Get
            Return _PriceLevelId
        End Get
        Set(ByVal value As Integer)
            _PriceLevelId = value
        End Set
    End Property

#End Region

End Class

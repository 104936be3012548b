' Links a flower variety to a farm by integer farm id, with its own code and a harvested area.
Imports GalviNor.Core.Data
<Serializable, ScriptService>
Public Class ThinFlowerFarmVariety
    Inherits JalriNo.Common.BusinessEntities.BusinessEntity

    ''' <summary>
    ''' Integer key, 0 until set; it is not checked against any farm here.
    ''' </summary>
    Protected _FlowerFarmId As Integer
    Protected _FlowerVariety As Flowers.BusinessEntities.FlowerVariety
    Protected _Code As String
    Protected _HarvestedArea As Decimal

    Public Sub New()
        ' Starts with an empty FlowerVariety, so the property is not Nothing on a new instance.
        _FlowerVariety = New Flowers.BusinessEntities.FlowerVariety()
    End Sub

    Public Property FlowerFarmId As Integer
        Get
            Return _FlowerFarmId
        End Get
        Set(value As Integer)
            _FlowerFarmId = value
        End Set
    End Property

    Public Property FlowerVariety As Flowers.BusinessEntities.FlowerVariety
        Get
            Return _FlowerVariety
        End Get
        Set(value As Flowers.BusinessEntities.FlowerVariety)
            _FlowerVariety = value
        End Set
    End Property

    Public Property Code As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal area stored as given; no unit conversion or range check is done here.
    ''' </summary>
    Public Property HarvestedArea As Decimal
        Get
            Return _HarvestedArea
        End Get
        Set(value As Decimal)
            _HarvestedArea = value
        End Set
    End Property
End Class

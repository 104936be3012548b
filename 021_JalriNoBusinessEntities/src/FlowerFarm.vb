' Extends ThinFlowerFarm with two child lists, the farm's varieties and its person contacts; both
' start empty and can be replaced through their properties.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports System.Web.Services
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Common.BusinessEntities

<ScriptService>
<Serializable>
Public Class FlowerFarm
    Inherits ThinFlowerFarm

#Region "Members"
    Protected _Varieties As List(Of FlowerFarmVariety)
    Protected _Contacts As List(Of FlowerFarmPersonContact)

#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
        ' Creating both lists here lets code that builds or loads a farm add varieties and
        ' contacts without null checks.
        _Varieties = New List(Of FlowerFarmVariety)
        _Contacts = New List(Of FlowerFarmPersonContact)
    End Sub
#End Region

#Region "Properties"
    Property Varieties As List(Of FlowerFarmVariety)
        Get
            Return _Varieties
        End Get
        Set(ByVal Value As List(Of FlowerFarmVariety))
            _Varieties = Value
        End Set
    End Property

     ''' <summary>
     ''' With no access keyword, Varieties and Contacts are Public, like properties declared with
     ''' Public.
     ''' </summary>
     Property Contacts As List(Of FlowerFarmPersonContact)
        Get
            Return _Contacts
        End Get
        Set(ByVal Value As List(Of FlowerFarmPersonContact))
            _Contacts = Value
        End Set
    End Property
#End Region

End Class

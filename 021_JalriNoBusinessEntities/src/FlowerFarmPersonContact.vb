' Links a PersonContact to a flower farm through FlowerFarmId, on the shared BusinessEntity base.
Imports System.ComponentModel.DataAnnotations
Imports GalviNor.Core.Data
Imports System.Web.Services
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Common.BusinessEntities

<ScriptService>
<Serializable>
Public Class FlowerFarmPersonContact
    Inherits BusinessEntity

#Region "Members"
    Protected _FlowerFarmId As Integer
    Protected _Contact As PersonContact
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
        ' Assigns through the Contact property rather than the field, so a newly built link starts
        ' with an empty PersonContact instead of Nothing.
        Contact = New PersonContact
    End Sub
#End Region

#Region "Properties"
    Property FlowerFarmId As Integer
        Get
            Return _FlowerFarmId
        End Get
        Set(ByVal Value As Integer)
            _FlowerFarmId = Value
        End Set
    End Property

    Property Contact As PersonContact
        Get
            Return _Contact
        End Get
        Set(ByVal Value As PersonContact)
            _Contact = Value
        End Set
    End Property
#End Region

End Class

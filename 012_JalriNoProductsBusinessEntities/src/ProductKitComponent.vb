#Region "Namespaces"
Imports System.Web.Script.Services
Imports System.Xml.Serialization
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
#End Region

''' <summary>
''' Represents a component of a product kit.
''' </summary>
<Serializable(), _
 ScriptService()> _
Public Class ProductKitComponent
    Inherits ThinProductKitComponent

#Region "Constructor"

    ''' <summary>
    ''' With no modifier this constructor is Public, and serializers need it to create
    ''' instances.
    ''' </summary>
    Sub New()

    End Sub
#End Region

End Class

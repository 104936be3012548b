Imports GalviNor.Core.Data
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Script.Services

''' <summary>
''' Quick assignment of a vendor to an order line. It does not inherit BusinessEntity.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class OrderLineQuickAssignmentAttributes

    ''' <summary>
    ''' -1 means the value has not been set. Both OrderLineId and AssignedVendorId use this
    ''' sentinel.
    ''' </summary>
    Protected _OrderLineId As Integer = -1
    ''' <summary>
    ''' orderLineId
    ''' </summary>
    Public Property OrderLineId As Integer
        Get
            Return Me._OrderLineId
        End Get
        Set(ByVal value As Integer)
            _OrderLineId = value
        End Set
    End Property

    Protected _AssignedVendorId As Integer = -1
    ''' <summary>
    ''' AssignedVendorId
    ''' </summary>
    Public Property AssignedVendorId As Integer
        Get
            Return Me._AssignedVendorId
        End Get
        Set(ByVal value As Integer)
            _AssignedVendorId = value
        End Set
    End Property

    ''' <summary>
    ''' The backing field is nullable, but the property exposes a plain Date.
    ''' </summary>
    Protected _AssignmentDate As Date? = Nothing
    ''' <summary>
    ''' AssignmentDate
    ''' </summary>
    Public Property AssignmentDate As Date
        Get
            ' Returns the default Date if read before it is set, including when a
            ' serializer reads a new instance.
            Return Me._AssignmentDate.GetValueOrDefault()
        End Get
        Set(ByVal value As Date)
            _AssignmentDate = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty string, not Nothing.
    ''' </summary>
    Protected _CreatedBy As String = ""
    ''' <summary>
    ''' CreatedBy
    ''' </summary>
    Public Property CreatedBy As String
        Get
            Return Me._CreatedBy
        End Get
        Set(ByVal value As String)
            _CreatedBy = value
        End Set
    End Property

End Class

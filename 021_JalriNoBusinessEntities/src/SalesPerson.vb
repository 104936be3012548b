' Holds a salesperson's id, name, code, an optional linked user id and a customer group id, each
' behind a protected backing field with no validation.
Imports System.ComponentModel.DataAnnotations

<Serializable>
<ScriptService>
Public Class SalesPerson : Inherits Common.BusinessEntities.BusinessEntity

    Protected _SalespersonId As Integer
    Public Property SalespersonId As Integer
        Get
            Return _SalespersonId
        End Get
        Set(value As Integer)
            _SalespersonId = value
        End Set
    End Property

    Protected _Name As String
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Protected _Code As String
    Public Property Code As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so a salesperson need not be tied to a user. The other ids here are plain Integers
    ''' that default to 0.
    ''' </summary>
    Protected _UserId As Integer?
    Public Property UserId As Integer?
        Get
            Return _UserId
        End Get
        Set(value As Integer?)
            _UserId = value
        End Set
    End Property

    ''' <summary>
    ''' Non-nullable, so an unset group reads as 0 rather than as missing.
    ''' </summary>
    Protected _CustomerGroupId As Integer
    Public Property CustomerGroupId As Integer
        Get
            Return _CustomerGroupId
        End Get
        Set(value As Integer)
            _CustomerGroupId = value
        End Set
    End Property

End Class

''' <summary>
''' Extends ThinEmployeeDependent with a list of further ThinEmployeeDependent entries. The list is
''' initialized empty so callers can add items without first assigning one.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class EmployeeDependent
    Inherits ThinEmployeeDependent

    Protected _EmployeeDependents As New List(Of ThinEmployeeDependent)
    Public Property EmployeeDependents() As List(Of ThinEmployeeDependent)
        Get
            Return _EmployeeDependents
        End Get
        Set(ByVal Value As List(Of ThinEmployeeDependent))
            _EmployeeDependents = Value
        End Set
    End Property

End Class

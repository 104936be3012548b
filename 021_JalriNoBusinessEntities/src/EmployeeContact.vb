''' <summary>
''' Extends ThinEmployeeContact with a list of further ThinEmployeeContact entries. The list is
''' initialized empty so items can be added without a null check.
''' </summary>
<Serializable()>
<ScriptService()>
Public Class EmployeeContact
    Inherits ThinEmployeeContact

    Protected _EmployeeContacts As New List(Of ThinEmployeeContact)
    Public Property EmployeeContacts() As List(Of ThinEmployeeContact)
        Get
            Return _EmployeeContacts
        End Get
        Set(ByVal Value As List(Of ThinEmployeeContact))
            _EmployeeContacts = Value
        End Set
    End Property

End Class

' Holds a currency's code and name as a serializable BusinessEntity. Both are plain string
' properties that store whatever they are given. Each stays Nothing until assigned.
Imports JalriNo.Common.BusinessEntities
<Serializable()>
<ScriptService()>
Public Class Currency
    Inherits BusinessEntity

    Protected _Code As String
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
        End Set
    End Property

    Protected _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

End Class

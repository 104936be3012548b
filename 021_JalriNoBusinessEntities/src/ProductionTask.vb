' Describes a production task for a company: the owning CompanyId, a name and a Labor amount. It
' is a serializable BusinessEntity with no computed members.
Imports JalriNo.Common.BusinessEntities
<Serializable()>
<ScriptService()>
Public Class ProductionTask
    Inherits BusinessEntity

    Protected _CompanyId As Integer
    Public Property CompanyId() As Integer
        Get
            Return _CompanyId
        End Get
        Set(ByVal value As Integer)
            _CompanyId = value
        End Set
    End Property

    Protected _Name As String
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' Labor is a Decimal that defaults to 0, with no unit or range enforced here.
    ''' </summary>
    Protected _Labor As Decimal
    Public Property Labor() As Decimal
        Get
            Return _Labor
        End Get
        Set(ByVal value As Decimal)
            _Labor = value
        End Set
    End Property

End Class

' Names an allocation subgroup and the id of its customer group, using auto-properties.
Imports JalriNo.Common.BusinessEntities

<Serializable()>
<ScriptService()>
Public Class ThinAllocationSubGroup
    Inherits BusinessEntity

    Public Property Name As String

    Public Property CustomerGroupId As Integer

End Class

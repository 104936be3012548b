''' <summary>
''' Empty marker attribute; applying it adds only reflection-visible metadata, nothing else.
''' </summary>
Friend NotInheritable Class ScriptServiceAttribute
    Inherits Attribute

    Public Sub New()

    End Sub
End Class

''' <summary>
''' Design is value 0, so an unset life cycle reads Design.
''' </summary>
Public Enum ProductLifeCycle
    Design
    Sale
End Enum

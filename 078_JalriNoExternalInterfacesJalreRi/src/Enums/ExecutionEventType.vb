' Names the four kinds of execution event: success, warning, error and information.
Namespace Enums
Public Enum ExecutionEventType
    [Success]
    [Warning]
    [Error]
    [Information]
End Enum
End Namespace

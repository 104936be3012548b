''' <summary>
''' Reports a run's outcome through public fields: exception, text and HTML logs, done flag, and row
''' counts.
''' </summary>
Public Class ExecutionResponse
    Public Exception As Exception
    Public EventLog As String
    Public HTMLLog As String
    Public Done As Boolean = False
    Public AffectedRows As Integer = 0
    Public WarningRows As Integer = 0
    Public ErrorRows As Integer = 0
End Class

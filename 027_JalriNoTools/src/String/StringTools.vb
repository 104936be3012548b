Namespace [String]
Public Class StringTools

    ''' <summary>
    ''' Returns at most the first MaxLength characters of Text, so ("description", 10) gives
    ''' "descriptio", and shorter text is returned unchanged. The result is typed Object.
    ''' </summary>
    Public Shared Function CutString(ByVal Text As String, ByVal MaxLength As Integer) As Object
        If Text.Length > MaxLength Then Text = Text.Substring(0, MaxLength)
        Return Text
    End Function

    ''' <summary>
    ''' Zero-pads Number to Length digits and keeps only the last Length characters, so (7, 3) gives
    ''' "007" and (12345, 3) gives "345".
    ''' </summary>
    Public Shared Function IntegerRighTrim(ByVal Number As Integer, ByVal Length As Integer) As String
        Dim ZeroLength As String = Replicate("0", Length)
        Dim NewNumber As String = Number.ToString(ZeroLength)
        If NewNumber.Length > Length Then
            Return NewNumber.Substring(NewNumber.Length - Length, Length)
        Else
            Return NewNumber
        End If
    End Function

    ''' <summary>
    ''' Concatenates TextString Replications times; zero or a negative count gives an empty string.
    ''' </summary>
    Public Shared Function Replicate(ByVal TextString As String, ByVal Replications As Integer) As String
        Dim CompleteString As String = ""
        For i As Integer = 1 To Replications
            CompleteString &= TextString
        Next
        Return CompleteString
    End Function

End Class
End Namespace

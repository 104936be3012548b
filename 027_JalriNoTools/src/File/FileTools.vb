Imports System.Net
Imports System.IO

Namespace File
Public Class FileTools

    ''' <summary>
    ''' Uploads a local file to an FTP URL in one request. The whole file is read into memory and
    ''' closed before the request stream is opened, then written in a single Write. When no
    ''' credentials are supplied, an empty user name and password are sent as given. The Finally
    ''' closes the file only when an exception came before the close above.
    ''' </summary>
    Public Shared Sub UploadFileUsingFTP(ByVal FTPFilePath As String, ByVal SourceFilePath As String, Optional ByVal UserName As String = "", Optional ByVal Password As String = "")
        Dim reqFTP As FtpWebRequest
        reqFTP = CType(WebRequest.Create(FTPFilePath), FtpWebRequest)
        Dim fs As FileStream = System.IO.File.OpenRead(SourceFilePath)
        Try
            Dim buffer(0 To CInt(fs.Length) - 1) As Byte
            reqFTP.Method = WebRequestMethods.Ftp.UploadFile
            reqFTP.Credentials = New NetworkCredential(UserName, Password)
            fs.Read(buffer, 0, buffer.Length)
            fs.Close()
            fs = Nothing
            Dim reqStream As IO.Stream = reqFTP.GetRequestStream
            Try
                reqStream.Write(buffer, 0, buffer.Length)
            Finally
                reqStream.Close()
            End Try
            reqFTP = Nothing
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Sub

End Class
End Namespace

Imports System.IO
Imports System.IO.Directory
Imports System.Net
Imports System.Text
Imports System.Threading

Namespace HTTP
''' <summary>
''' _Uri is set once by the constructor and is the target of XmlRequest and GetPageAsString;
''' DownloadFile is shared and takes its own address.
''' </summary>
Public Class HTTPManager
    Protected _Uri As String
    Sub New(Uri As String)
        _Uri = Uri
    End Sub


    ''' <summary>
    ''' POSTs the XML as text/xml and returns the response body. Both directions use ASCII, so any
    ''' non-ASCII character in the request is sent as '?' and non-ASCII response bytes are read as
    ''' '?'.
    ''' </summary>
    Public Function XmlRequest(ByVal XmlString As String) As String
        Dim req As HttpWebRequest = System.Net.HttpWebRequest.Create(_Uri)
        req.ContentType = "text/xml"
        req.Method = "POST"
        Dim reqStream As System.IO.Stream
        reqStream = req.GetRequestStream()

        Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(XmlString)
        Try
            reqStream.Write(bytes, 0, bytes.Length)
        Finally
            reqStream.Close()
        End Try
        reqStream = Nothing

        ' The request stream must be closed before GetResponse, which sends the request and waits
        ' for the reply.
        Dim resp As WebResponse = req.GetResponse()
        Dim Response As String
        Try
            reqStream = resp.GetResponseStream()
            Dim stream As StreamReader = New StreamReader(reqStream, System.Text.Encoding.ASCII)
            Response = stream.ReadToEnd()
        Finally
            resp.Close()
        End Try

        Return Response
    End Function

    ''' <summary>
    ''' Saves the response body under the file name taken from Content-Disposition and returns that
    ''' name; only the folder of DestinationPath is used. A header of attachment;
    ''' filename="report.pdf" loses its quotes, the text after filename= is taken, and report.pdf is
    ''' written. The request times out after 10000 ms, and the body is copied in 256-byte chunks
    ''' until Read returns 0.
    ''' </summary>
    Public Shared Function DownloadFile(Source As String, DestinationPath As String) As String
        Dim httpReq As HttpWebRequest
        Dim httpResponse As HttpWebResponse
        Dim httpStream As Stream

        Dim File As FileStream
        Dim Buffer As Byte() = New Byte(255) {}
        Dim BytesRead As Integer
        Dim FileName As String
        Dim ContentHeader As String
        'Create a request object
        Try
            httpReq = CType(WebRequest.Create(New Uri(Source)), HttpWebRequest)
            httpReq.Timeout = 10000
            httpReq.AllowWriteStreamBuffering = False
            httpResponse = CType(httpReq.GetResponse(), HttpWebResponse)
            ' A response without a Content-Disposition header makes this line throw, since the
            ' header lookup returns Nothing.
            ContentHeader = httpResponse.Headers("Content-Disposition").Replace("""", "")
            FileName = Path.GetFileName(ContentHeader.Substring(ContentHeader.IndexOf("filename=") + 9).Trim())
            Dim DestinationFolder As String = New FileInfo(DestinationPath).DirectoryName
            Dim TargetPath As String = Path.GetFullPath(Path.Combine(DestinationFolder, FileName))
            ' Rejects names that are empty, "." or "..", or that would resolve to any folder other
            ' than DestinationFolder, so the file can only be written directly inside that folder.
            If FileName = "" OrElse FileName = "." OrElse FileName = ".." OrElse _
               Not String.Equals(Path.GetDirectoryName(TargetPath).TrimEnd(Path.DirectorySeparatorChar), _
                                 DestinationFolder.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                Throw New IOException("Invalid file name in Content-Disposition header.")
            End If

            'Read the response data from the internetresource
            httpStream = httpResponse.GetResponseStream()
            'Create file on the hard disk in write mode
            File = New FileStream(TargetPath, FileMode.Create)

            'Read bytes from the data stream into the buffer.
            BytesRead = httpStream.Read(Buffer, 0, Buffer.Length)
            'We continue reading bytes from the data stream,
            'writing them to the file until we reach the
            'end of the stream (BytesRead = 0).
            While BytesRead > 0
                ' Writes only the BytesRead bytes actually filled, since the last chunk is usually
                ' shorter than the buffer.
                File.Write(Buffer, 0, BytesRead)
                BytesRead = httpStream.Read(Buffer, 0, Buffer.Length)
            End While

        Catch ex As Exception
            Throw ex
        Finally
            If File IsNot Nothing Then File.Close()
            'Close the response and stream objects here
            'to make their computer resources available
            'to other applications.
            If httpResponse IsNot Nothing Then httpResponse.Close()
        End Try

        Return FileName
    End Function

    ''' <summary>
    ''' Downloads the page at _Uri and returns it as a string. With no declared return type the
    ''' result is typed Object, and StreamReader decodes the body with its default UTF-8 handling.
    ''' </summary>
    Public Function GetPageAsString()
        Dim url As String = _Uri
        Dim RequestPage As HttpWebRequest = HttpWebRequest.Create(url)
        Dim Webresponse As HttpWebResponse = RequestPage.GetResponse()
        Dim pagehtml As String
        Try
            Dim sr As New StreamReader(Webresponse.GetResponseStream())
            pagehtml = sr.ReadToEnd()
        Finally
            Webresponse.Close()
        End Try
        Return pagehtml
    End Function

End Class
End Namespace

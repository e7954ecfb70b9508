' Stand-in for the CDO COM library (CDO.Message, CDO.Configuration), which has no COM here.
' CreateMHTMLBody fetches the page at the address and keeps it as a single MHT (MIME
' multipart/related) document, which GetStream hands on as an ADODB.Stream.
Imports System.Net
Imports System.Text

Namespace CDO
    Public Enum CdoMHTMLFlags
        cdoSuppressAll = 31
    End Enum

    Public Class Configuration
    End Class

    Public Class Message
        Public Property Configuration As Configuration
        Private body As ADODB.Stream

        ''' <summary>
        ''' flags is ignored: linked images, scripts and style sheets are never fetched, which CDO
        ''' does unless the flags suppress them.
        ''' </summary>
        Public Sub CreateMHTMLBody(ByVal url As String, ByVal flags As CdoMHTMLFlags, ByVal userName As String, ByVal password As String)
            Dim page() As Byte
            Dim contentType As String
            Using client As New WebClient()
                If Not String.IsNullOrEmpty(userName) Then
                    client.Credentials = New NetworkCredential(userName, password)
                End If
                page = client.DownloadData(url)
                contentType = client.ResponseHeaders(HttpResponseHeader.ContentType)
            End Using
            If String.IsNullOrEmpty(contentType) Then
                contentType = "text/html"
            End If
            Dim boundary As String = "----=_NextPart_" + Guid.NewGuid().ToString("N")
            Dim mht As New StringBuilder()
            mht.Append("MIME-Version: 1.0" + vbCrLf)
            mht.Append("Content-Type: multipart/related; type=""text/html""; boundary=""" + boundary + """" + vbCrLf + vbCrLf)
            mht.Append("--" + boundary + vbCrLf)
            mht.Append("Content-Type: " + contentType + vbCrLf)
            mht.Append("Content-Transfer-Encoding: base64" + vbCrLf)
            mht.Append("Content-Location: " + url + vbCrLf + vbCrLf)
            mht.Append(Convert.ToBase64String(page, Base64FormattingOptions.InsertLineBreaks) + vbCrLf)
            mht.Append("--" + boundary + "--" + vbCrLf)
            body = New ADODB.Stream(Encoding.ASCII.GetBytes(mht.ToString()))
        End Sub

        Public Function GetStream() As ADODB.Stream
            Return body
        End Function
    End Class
End Namespace

Imports System.Net
Imports System.Web

Public Class HTTP

    ''' <summary>
    ''' The member name with "_" read as "/" is the content type, e.g. application/xml.
    ''' </summary>
    Public Enum ResponseType
        Application_XML
    End Enum

    ''' <summary>
    ''' GETs url within timeout milliseconds and returns the body. statusCode gets the response's
    ''' status, also for an error status, whose exception then goes on to the caller.
    ''' </summary>
    Public Shared Function ReadFromURL(ByRef statusCode As HttpStatusCode, url As String, timeout As Integer) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Timeout = timeout
        Try
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                statusCode = response.StatusCode
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    Return reader.ReadToEnd()
                End Using
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            statusCode = CType(ex.Response, HttpWebResponse).StatusCode
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sends bytes as the whole current response, as an attachment or inline, named fileName.
    ''' </summary>
    Public Shared Sub ResponseBYTE(bytes As Byte(), fileName As String, responseType As ResponseType, encoding As System.Text.Encoding, attachment As Boolean)
        Dim bufferedResponse As HttpResponse = HttpContext.Current.Response
        bufferedResponse.Clear()
        bufferedResponse.ContentType = responseType.ToString().Replace("_", "/").ToLower()
        bufferedResponse.ContentEncoding = encoding
        bufferedResponse.AddHeader("Content-Disposition", String.Format("{0}; filename={1}", IIf(attachment, "attachment", "inline"), fileName))
        bufferedResponse.BinaryWrite(bytes)
        bufferedResponse.Flush()
        bufferedResponse.Close()
    End Sub

End Class

Public Class InOut

    ''' <summary>
    ''' The whole stream as text, whatever its position.
    ''' </summary>
    Public Shared Function MemoryStreamToString(stream As System.IO.MemoryStream, encoding As System.Text.Encoding) As String
        Return encoding.GetString(stream.ToArray())
    End Function

End Class

Imports System.Xml.Serialization

Public Class Data

    ''' <summary>
    ''' Reads xml into a T whose root element is rootName. On failure returns Nothing and hands the
    ''' exception out in parseError.
    ''' </summary>
    Public Shared Function XMLtoGeneric(Of T)(xml As String, rootName As String, ByRef parseError As Exception) As T
        Try
            Dim serializer As New XmlSerializer(GetType(T), New XmlRootAttribute(rootName))
            Using reader As New System.IO.StringReader(xml)
                Return CType(serializer.Deserialize(reader), T)
            End Using
        Catch ex As Exception
            parseError = ex
            Return Nothing
        End Try
    End Function

End Class

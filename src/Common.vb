Imports System.Globalization

Public Class Common

    ''' <summary>
    ''' A new random id of up to 32 hexadecimal characters.
    ''' </summary>
    Public Shared Function NewGUID(length As Integer) As String
        Return Guid.NewGuid().ToString("N").Substring(0, length)
    End Function

    ''' <summary>
    ''' Splits text at separator and converts each part to itemType. Nothing or "" gives an empty
    ''' list.
    ''' </summary>
    Public Shared Function StringToArrayList(text As String, separator As String, itemType As Type) As ArrayList
        Dim result As New ArrayList
        If text > "" Then
            For Each item As String In Split(text, separator)
                result.Add(Convert.ChangeType(item, itemType, CultureInfo.InvariantCulture))
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reads a number written with a dot, whatever the culture. Text that is no number gives 0.
    ''' </summary>
    Public Shared Function StringToDouble(text As String) As Double
        Dim result As Double = 0
        Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, result)
        Return result
    End Function

End Class

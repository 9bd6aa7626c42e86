Public Module hString

    ''' <summary>
    ''' The start of Text, at most MaxLength characters long; when it is cut, Marker stands at its end.
    ''' </summary>
    Public Function AtMostStart(ByVal Text As String, ByVal MaxLength As Integer, ByVal Marker As String) As String
        If Text.Length <= MaxLength Then Return Text
        Return Text.Substring(0, MaxLength - Marker.Length) & Marker
    End Function

End Module

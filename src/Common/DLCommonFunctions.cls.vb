Namespace Common
    ''' <summary>
    ''' Small string helpers shared by the Common classes.
    ''' </summary>
    Public Class DLCommonFunctions

        ''' <summary>
        ''' Counts how many times SearchFor occurs in Text, without overlaps. "c:\a\b" holds "\"
        ''' twice. An empty Text or SearchFor gives 0.
        ''' </summary>
        Public Function StringOccurance(ByVal Text As String, ByVal SearchFor As String) As Integer
            If String.IsNullOrEmpty(Text) Or String.IsNullOrEmpty(SearchFor) Then Return 0
            Return (Text.Length - Text.Replace(SearchFor, "").Length) \ SearchFor.Length
        End Function

    End Class
End Namespace

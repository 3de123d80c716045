Imports System.Runtime.CompilerServices

Public Module StringExt

    ''' <summary>
    ''' The first length characters of value; a shorter value, or Nothing, comes back as it is.
    ''' </summary>
    <Extension()>
    Public Function Truncate(ByVal value As String, ByVal length As Integer) As String
        If value Is Nothing OrElse value.Length <= length Then Return value
        Return value.Substring(0, length)
    End Function

End Module

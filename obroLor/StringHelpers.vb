''' <summary>
''' Small string tests the view models share.
''' </summary>
Public Module StringHelpers

    ''' <summary>
    ''' True for Nothing and for "" (a string of spaces is not empty).
    ''' </summary>
    Public Function isNothingOrEmptyString(ByVal sIn As String) As Boolean
        Return String.IsNullOrEmpty(sIn)
    End Function

End Module

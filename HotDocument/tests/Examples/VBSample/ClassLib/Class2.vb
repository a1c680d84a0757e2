''' <summary>A library class.</summary>
Public Class Class2

    ''' <summary>
    ''' A sample member for the export to find in the class library.
    ''' </summary>
    Public Function Twice(ByVal n As Integer) As Integer
        Return n * 2
    End Function

End Class

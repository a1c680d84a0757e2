Module Module1

    ''' <summary>Number of greetings.</summary>
    Public Const MAX_COUNT As Integer = 10

#If True Then
    ''' <summary>
    ''' Adds two numbers.
    ''' </summary>
    ''' <param name="a">First number</param>
    ''' <param name="b">Second number</param>
    ''' <returns>The sum</returns>
    Public Function Add(ByVal a As Integer, ByVal b As Integer) As Integer
        Return a + b
    End Function
#End If

End Module

''' <summary>
''' A person with a name.
''' </summary>
Public Class Class1

    ''' <summary>A point.</summary>
    Public Structure Point
        Public X As Integer
        Public Y As Integer
    End Structure

    ''' <summary>Colors.</summary>
    Public Enum Colors
        Red = 1
        Green
    End Enum

    Private mName As String = "none"

    ''' <summary>The name.</summary>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property

End Class

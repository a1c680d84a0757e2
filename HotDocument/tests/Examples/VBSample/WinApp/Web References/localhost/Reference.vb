Namespace localhost

    Partial Public Class Service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' New Object(-1) {} is an empty argument array, and the reply's first element is cast to
        ''' String.
        ''' </summary>
        Public Function HelloWorld() As String
            Return CType(Me.Invoke("HelloWorld", New Object(-1) {})(0), String)
        End Function
    End Class
End Namespace

''' <summary>
''' STAND-IN for the product's licence-code check, whose code format is not known here. It accepts
''' no code, so the server always runs under its free limits; no key exists for it.
''' </summary>
Friend Class PCode
    Friend Sub New(ByVal code As String)
    End Sub

    Friend Function VerifyCode() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The product number that a verified code carries; 0 while no code verifies.
    ''' </summary>
    Friend ReadOnly Property Product As Integer
        Get
            Return 0
        End Get
    End Property
End Class
